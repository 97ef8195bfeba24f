' Checks a catalog of virtualization consumer bindings and returns a report listing every rule
' broken. Evaluate drops null bindings and reports an empty catalog on its own. Otherwise it runs
' per-binding checks while collecting ids, then checks composed consumers against the complete id
' set, and finally requires each id in a fixed list. Every finding added here has Error severity,
' so any finding makes the report's ReadyForDataGridFoundation False.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic
Imports System.Linq

Namespace ZenleNor.Virtualization

    Friend NotInheritable Class DRAVOLIOVirtualizationIntegrationGate

        ''' <summary>
        ''' Finding codes carried by the report. InvalidBindingCode and InvalidComposedConsumerCode
        ''' are each used by several checks, so only the message tells those cases apart.
        ''' </summary>
        Friend Const EmptyCatalogCode As String = "DRAVOLIOVirtualizationIntegration.EmptyCatalog"
        Friend Const DuplicateConsumerCode As String = "DRAVOLIOVirtualizationIntegration.DuplicateConsumer"
        Friend Const MissingRequiredConsumerCode As String = "DRAVOLIOVirtualizationIntegration.MissingRequiredConsumer"
        Friend Const InvalidBindingCode As String = "DRAVOLIOVirtualizationIntegration.InvalidBinding"
        Friend Const OwnershipLeakCode As String = "DRAVOLIOVirtualizationIntegration.OwnershipLeak"
        Friend Const InvalidExtentStrategyCode As String = "DRAVOLIOVirtualizationIntegration.InvalidExtentStrategy"
        Friend Const MissingAutoInvalidationCode As String = "DRAVOLIOVirtualizationIntegration.MissingAutoInvalidation"
        Friend Const InvalidComposedConsumerCode As String = "DRAVOLIOVirtualizationIntegration.InvalidComposedConsumer"

        ''' <summary>
        ''' Ids that must appear in every non-empty catalog; each absent id adds its own
        ''' MissingRequiredConsumer finding.
        ''' </summary>
        Private Shared ReadOnly RequiredConsumerIds As IReadOnlyList(Of String) =
            New String() {
                "DRAVOLIOListBox",
                "DRAVOLIOListView",
                "DRAVOLIODataGrid",
                "DRAVOLIOTreeView",
                "DRAVOLIOTileBox",
                "DRAVOLIODropDownListFloatContent",
                "DRAVOLIOFileExplorerView"
            }

        ''' <summary>
        ''' Private constructor; the gate exposes only shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        Friend Shared Function EvaluateCurrentConsumers() As DRAVOLIOVirtualizationIntegrationReport
            Return Evaluate(DRAVOLIOVirtualizationConsumerCatalog.GetCurrentConsumers())
        End Function

        Friend Shared Function Evaluate(bindings As IEnumerable(Of DRAVOLIOVirtualizationConsumerBinding)) As DRAVOLIOVirtualizationIntegrationReport
            Dim catalog As DRAVOLIOVirtualizationConsumerBinding() =
                If(bindings, Enumerable.Empty(Of DRAVOLIOVirtualizationConsumerBinding)()) _
                    .Where(Function(binding) binding IsNot Nothing) _
                    .ToArray()
            Dim findings As New List(Of DRAVOLIOVirtualizationReadinessFinding)()

            ' An empty catalog yields only the EmptyCatalog finding. The required-id check is
            ' skipped, so the seven required ids are not reported as missing.
            If catalog.Length = 0 Then
                findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                    EmptyCatalogCode,
                    "Current virtualization consumer catalog must not be empty.",
                    DRAVOLIOVirtualizationFindingSeverity.Error))
                Return New DRAVOLIOVirtualizationIntegrationReport(catalog, findings)
            End If

            ' Ordinal comparison makes ids case-sensitive, so ids that differ only by case are
            ' neither duplicates nor matches for required or child ids.
            Dim seen As New HashSet(Of String)(StringComparer.Ordinal)

            ' The checks are independent, so one binding can add several findings, and a duplicate
            ' binding is still checked in full.
            For Each binding As DRAVOLIOVirtualizationConsumerBinding In catalog
                If Not binding.IsStructurallyValid Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        InvalidBindingCode,
                        "Virtualization consumer binding is missing identity, type, or ownership facts.",
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                ' A missing type is left to IsStructurallyValid; this check only rejects types
                ' that are not classes, such as interfaces or structures.
                If binding.ConsumerType IsNot Nothing AndAlso Not binding.ConsumerType.IsClass Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        InvalidBindingCode,
                        "Virtualization consumer binding must reference a class type: " & binding.Id,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                If Not binding.ScrollRemainsConsumerOwned OrElse
                   Not binding.LayoutRemainsConsumerOwned OrElse
                   Not binding.SelectionRemainsConsumerOwned Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        OwnershipLeakCode,
                        "Virtualization consumer binding leaks Scroll, Layout, or Selection ownership into the virtualization engine: " & binding.Id,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                If Not binding.RequiresAutoInvalidationCoordinator OrElse
                   Not binding.RequiresConsumerBoundaryAudit Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        MissingAutoInvalidationCode,
                        "Virtualization consumer binding must require auto invalidation and boundary audit metadata: " & binding.Id,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                ' An enum variable can hold any value of its underlying type, so values outside
                ' the declared members are caught here.
                If Not [Enum].IsDefined(GetType(DRAVOLIOVirtualizationConsumerKind), binding.Kind) OrElse
                   Not [Enum].IsDefined(GetType(DRAVOLIOVirtualizationIntegrationStage), binding.Stage) OrElse
                   Not [Enum].IsDefined(GetType(DRAVOLIOVirtualizationAxis), binding.RecommendedAxis) Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        InvalidBindingCode,
                        "Virtualization consumer binding contains an undefined kind, stage, or axis value: " & binding.Id,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                If Not [Enum].IsDefined(GetType(DRAVOLIOVirtualizationExtentStrategy), binding.ExtentStrategy) Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        InvalidExtentStrategyCode,
                        "Virtualization consumer binding contains an undefined extent strategy value: " & binding.Id,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If

                ' HashSet.Add returns False for an id already present, so the second and later
                ' copies are reported while the first stays in the set.
                If Not seen.Add(binding.Id) Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        DuplicateConsumerCode,
                        "Duplicate virtualization consumer id: " & binding.Id,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If
            Next

            ' This second pass runs after every id is in the set, so a composed consumer may name
            ' child consumers that appear later in the catalog.
            For Each binding As DRAVOLIOVirtualizationConsumerBinding In catalog
                ' Only bindings at the composed stage are checked: their own composed flag must
                ' agree, and every child id must be cataloged.
                If binding.Stage = DRAVOLIOVirtualizationIntegrationStage.ComposedSharedControllerConsumer Then
                    If Not binding.IsComposedSharedControllerConsumer Then
                        findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                            InvalidComposedConsumerCode,
                            "Composed virtualization consumer must consume through official child consumers: " & binding.Id,
                            DRAVOLIOVirtualizationFindingSeverity.Error))
                    End If

                    For Each childId As String In binding.ComposedThroughConsumerIds
                        If Not seen.Contains(childId) Then
                            findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                                InvalidComposedConsumerCode,
                                "Composed virtualization consumer depends on an uncataloged child consumer: " & binding.Id & " -> " & childId,
                                DRAVOLIOVirtualizationFindingSeverity.Error))
                        End If
                    Next
                End If
            Next

            ' Required ids are matched against ids of all non-null bindings, including bindings
            ' that failed other checks.
            For Each requiredId As String In RequiredConsumerIds
                If Not seen.Contains(requiredId) Then
                    findings.Add(New DRAVOLIOVirtualizationReadinessFinding(
                        MissingRequiredConsumerCode,
                        "Missing virtualization consumer binding for current item surface: " & requiredId,
                        DRAVOLIOVirtualizationFindingSeverity.Error))
                End If
            Next

            ' The report receives the filtered catalog, so its counts exclude null bindings.
            Return New DRAVOLIOVirtualizationIntegrationReport(catalog, findings)
        End Function

    End Class

End Namespace
