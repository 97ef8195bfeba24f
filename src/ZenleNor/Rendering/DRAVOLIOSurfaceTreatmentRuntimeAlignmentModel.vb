' Describes how each surface consumer was aligned to the runtime material route, and summarises
' those results for a planning gate. An entry fills empty text and unset enum values with defaults
' when it is constructed, and it counts as aligned only when its status and five flags all agree.
' The report keeps an array of entries, skips null entries when counting or searching, and
' compares them with the consumer catalog's list of low-risk consumers.
' ReadyForLowRiskFramePairingPlanning is the combined check that requires full coverage, no
' blocked migrations and no interactive-control consumers.
Imports System

Namespace ZenleNor.Rendering

    ''' <summary>
    ''' An immutable snapshot of one consumer's outcome. All values are fixed in the constructor
    ''' after normalization.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry
        Friend ReadOnly Property ConsumerKind As DRAVOLIOSurfaceTreatmentConsumerKind
        Friend ReadOnly Property ConsumerName As String
        Friend ReadOnly Property Status As DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus
        Friend ReadOnly Property ResolvedMaterialKey As String
        Friend ReadOnly Property ResolvedFrameKey As String
        Friend ReadOnly Property ResolvedFrameStrength As DRAVOLIOSurfaceFrameStrength
        Friend ReadOnly Property ThemeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode
        Friend ReadOnly Property UsesRuntimeResolver As Boolean
        Friend ReadOnly Property PreservesDefaultVisual As Boolean
        Friend ReadOnly Property AlignsMaterialOnly As Boolean
        Friend ReadOnly Property DefersFrameRepaint As Boolean
        Friend ReadOnly Property BlocksHighRiskMigration As Boolean
        Friend ReadOnly Property Notes As String

        Friend Sub New(
            ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind,
            ByVal consumerName As String,
            ByVal status As DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus,
            ByVal resolvedMaterialKey As String,
            ByVal resolvedFrameKey As String,
            ByVal resolvedFrameStrength As DRAVOLIOSurfaceFrameStrength,
            ByVal themeInfluenceMode As DRAVOLIOSurfaceTreatmentThemeInfluenceMode,
            ByVal usesRuntimeResolver As Boolean,
            ByVal preservesDefaultVisual As Boolean,
            ByVal alignsMaterialOnly As Boolean,
            ByVal defersFrameRepaint As Boolean,
            ByVal blocksHighRiskMigration As Boolean,
            ByVal notes As String
        )
            Me.ConsumerKind = consumerKind
            ' A blank consumer name falls back to the enum member's name, so every entry still has
            ' a readable label.
            Me.ConsumerName = Normalize(consumerName, consumerKind.ToString())
            Me.Status = status
            Me.ResolvedMaterialKey = Normalize(resolvedMaterialKey, "surface.material.platform-default")
            Me.ResolvedFrameKey = Normalize(resolvedFrameKey, "platform.default")
            ' A strength value that is not a defined member, such as one cast from an out-of-range
            ' integer, is replaced with Level3.
            Me.ResolvedFrameStrength = NormalizeStrength(resolvedFrameStrength)
            ' A zero enum value is treated as unset and becomes ThemeBound.
            Me.ThemeInfluenceMode = If(themeInfluenceMode = 0, DRAVOLIOSurfaceTreatmentThemeInfluenceMode.ThemeBound, themeInfluenceMode)
            Me.UsesRuntimeResolver = usesRuntimeResolver
            Me.PreservesDefaultVisual = preservesDefaultVisual
            Me.AlignsMaterialOnly = alignsMaterialOnly
            Me.DefersFrameRepaint = defersFrameRepaint
            Me.BlocksHighRiskMigration = blocksHighRiskMigration
            Me.Notes = Normalize(notes, String.Empty)
        End Sub

        ''' <summary>
        ''' All six conditions must hold at once. The status must be
        ''' AlignedLowRiskRuntimeSurfaceVisualRoute, the resolver, default-visual, material-only and
        ''' deferred-repaint flags must be true, and the entry must not block high-risk migration.
        ''' If any one fails, the entry is left out of every aligned count and aligned check.
        ''' </summary>
        Friend ReadOnly Property IsAligned As Boolean
            Get
                Return Status = DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus.AlignedLowRiskRuntimeSurfaceVisualRoute AndAlso
                       UsesRuntimeResolver AndAlso
                       PreservesDefaultVisual AndAlso
                       AlignsMaterialOnly AndAlso
                       DefersFrameRepaint AndAlso
                       Not BlocksHighRiskMigration
            End Get
        End Property

        Private Shared Function Normalize(
            ByVal value As String,
            ByVal fallback As String
        ) As String
            ' Null becomes empty, and a whitespace-only value falls back just as an empty one
            ' does.
            Dim normalizedValue As String = (If(value, String.Empty)).Trim()
            Return If(normalizedValue.Length = 0, fallback, normalizedValue)
        End Function

        Private Shared Function NormalizeStrength(
            ByVal value As DRAVOLIOSurfaceFrameStrength
        ) As DRAVOLIOSurfaceFrameStrength
            Return If([Enum].IsDefined(GetType(DRAVOLIOSurfaceFrameStrength), value), value, DRAVOLIOSurfaceFrameStrength.Level3)
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOSurfaceTreatmentRuntimeAlignmentReport
        ''' <summary>
        ''' This array is never null after construction. It may contain null elements, which the
        ''' counting and searching members skip.
        ''' </summary>
        Private ReadOnly _entries As DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry()

        Friend Sub New(
            ByVal name As String,
            ByVal entries As DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry()
        )
            Me.Name = Normalize(name, "Surface Treatment Low-Risk Runtime Alignment")
            ' A null array becomes an empty one. A non-null array is kept as the same reference
            ' and is not copied.
            _entries = If(entries, New DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry() {})
        End Sub

        Friend ReadOnly Property Name As String

        Friend ReadOnly Property Entries As DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry()
            Get
                ' A shallow copy is returned, so callers cannot replace or reorder the report's
                ' own slots. The entry objects themselves are shared.
                Return CType(_entries.Clone(), DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry())
            End Get
        End Property

        Friend ReadOnly Property EntryCount As Integer
            Get
                Return _entries.Length
            End Get
        End Property

        Friend ReadOnly Property LowRiskAlignedCount As Integer
            Get
                Dim count As Integer = 0
                For Each entry As DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry In _entries
                    ' A null element is neither aligned nor counted.
                    If entry IsNot Nothing AndAlso entry.IsAligned Then count += 1
                Next
                Return count
            End Get
        End Property

        Friend ReadOnly Property HighRiskBlockedCount As Integer
            Get
                Dim count As Integer = 0
                For Each entry As DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry In _entries
                    If entry IsNot Nothing AndAlso entry.BlocksHighRiskMigration Then count += 1
                Next
                Return count
            End Get
        End Property

        Friend ReadOnly Property HasPanelShellRuntimeAlignment As Boolean
            Get
                Return ContainsAlignedConsumer(DRAVOLIOSurfaceTreatmentConsumerKind.PanelShellSurface)
            End Get
        End Property

        Friend ReadOnly Property HasApplicationChromeRuntimeAlignment As Boolean
            Get
                Return ContainsAlignedConsumer(DRAVOLIOSurfaceTreatmentConsumerKind.ApplicationChromeSurface)
            End Get
        End Property

        Friend ReadOnly Property HasProgressRuntimeAlignment As Boolean
            Get
                Return ContainsAlignedConsumer(DRAVOLIOSurfaceTreatmentConsumerKind.ProgressSurface)
            End Get
        End Property

        Friend ReadOnly Property HasLowRiskRuntimeAlignment As Boolean
            Get
                ' The required consumer kinds come from the catalog. Every kind must have at least
                ' one aligned entry, and a null or empty catalog list makes this false.
                Return ContainsAllAlignedConsumers(DRAVOLIOSurfaceTreatmentConsumerCatalog.LowRiskRuntimeAlignedConsumers())
            End Get
        End Property

        Friend ReadOnly Property ExcludesInteractiveControls As Boolean
            Get
                For Each entry As DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry In _entries
                    ' A null entry fails this check outright, unlike in the counting members. An
                    ' empty report returns True because the loop never runs.
                    If entry Is Nothing OrElse Not DRAVOLIOSurfaceTreatmentConsumerCatalog.ExcludesInteractiveControlConsumer(entry.ConsumerKind) Then
                        Return False
                    End If
                Next

                Return True
            End Get
        End Property

        Friend ReadOnly Property DefersFrameRepaintForAllAlignedConsumers As Boolean
            Get
                For Each entry As DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry In _entries
                    If entry IsNot Nothing AndAlso entry.IsAligned AndAlso Not entry.DefersFrameRepaint Then Return False
                Next

                ' Even when no aligned entry objects to deferring, at least one aligned entry must
                ' exist, so an empty or wholly unaligned report returns False.
                Return LowRiskAlignedCount > 0
            End Get
        End Property

        Friend ReadOnly Property ReadyForLowRiskFramePairingPlanning As Boolean
            Get
                ' Requiring EntryCount and LowRiskAlignedCount to both equal the catalog count
                ' means every slot must hold an aligned, non-null entry. Together with
                ' HasLowRiskRuntimeAlignment, this also rules out duplicate kinds. For example,
                ' with three catalog kinds, two aligned panel entries plus one aligned progress
                ' entry give counts of 3 but leave a catalog kind uncovered, so the result is
                ' False.
                Return HasLowRiskRuntimeAlignment AndAlso
                       EntryCount = DRAVOLIOSurfaceTreatmentConsumerCatalog.LowRiskRuntimeAlignedConsumerCount AndAlso
                       LowRiskAlignedCount = DRAVOLIOSurfaceTreatmentConsumerCatalog.LowRiskRuntimeAlignedConsumerCount AndAlso
                       HighRiskBlockedCount = 0 AndAlso
                       ExcludesInteractiveControls AndAlso
                       DefersFrameRepaintForAllAlignedConsumers
            End Get
        End Property

        ''' <summary>
        ''' Linear scan that stops at the first non-null entry with a matching status.
        ''' </summary>
        Friend Function ContainsStatus(
            ByVal status As DRAVOLIOSurfaceTreatmentRuntimeAlignmentStatus
        ) As Boolean
            For Each entry As DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry In _entries
                If entry IsNot Nothing AndAlso entry.Status = status Then Return True
            Next

            Return False
        End Function

        Friend Function ContainsConsumerKind(
            ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind
        ) As Boolean
            For Each entry As DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry In _entries
                If entry IsNot Nothing AndAlso entry.ConsumerKind = consumerKind Then Return True
            Next

            Return False
        End Function

        Private Function ContainsAllAlignedConsumers(
            ByVal consumers As DRAVOLIOSurfaceTreatmentConsumerKind()
        ) As Boolean
            ' Null or empty input gives False instead of the vacuous True a plain loop would
            ' return.
            If consumers Is Nothing OrElse consumers.Length = 0 Then Return False

            For Each consumer As DRAVOLIOSurfaceTreatmentConsumerKind In consumers
                If Not ContainsAlignedConsumer(consumer) Then Return False
            Next

            Return True
        End Function

        Private Function ContainsAlignedConsumer(
            ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind
        ) As Boolean
            For Each entry As DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry In _entries
                ' Any one aligned entry of the kind is enough, even when other entries of that
                ' kind are unaligned.
                If entry IsNot Nothing AndAlso entry.ConsumerKind = consumerKind AndAlso entry.IsAligned Then Return True
            Next

            Return False
        End Function

        Private Function ContainsBlockedConsumer(
            ByVal consumerKind As DRAVOLIOSurfaceTreatmentConsumerKind
        ) As Boolean
            For Each entry As DRAVOLIOSurfaceTreatmentRuntimeAlignmentEntry In _entries
                ' This matches on the blocking flag alone, whatever the entry's status.
                If entry IsNot Nothing AndAlso entry.ConsumerKind = consumerKind AndAlso entry.BlocksHighRiskMigration Then Return True
            Next

            Return False
        End Function

        Private Shared Function Normalize(
            ByVal value As String,
            ByVal fallback As String
        ) As String
            Dim normalizedValue As String = (If(value, String.Empty)).Trim()
            Return If(normalizedValue.Length = 0, fallback, normalizedValue)
        End Function
    End Class

End Namespace
