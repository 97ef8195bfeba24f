' Cross-checks the component registry against the responsive-layout consumption audit and collects
' the results into a closure report. VerifyCurrent reads the registry, runs the consumption audit
' and indexes its items by component name. It then walks each descriptor, checking that its simple
' type name has a responsive item and that concrete DRAVOLIOControlBase types implement the two
' measurement interfaces. Responsive items with no matching descriptor are counted afterwards, and
' only a run with no finding of any severity gets a single Info "Closed" finding. All matching
' uses Type.Name with ordinal, case-sensitive comparison.
Imports System.Collections.ObjectModel
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls

Namespace ZenleNor.Layout

    '''<summary>
    '''Verifies that every registered DRAVOLIO element is represented by the responsive-consumption
    '''closure evidence used by Size/Layout.
    '''</summary>
    Friend NotInheritable Class DRAVOLIOSizeLayoutElementClosureAudit
        ''' <summary>
        ''' Responsive items with these exact names may exist without a registry descriptor; they
        ''' are still counted as extras but raise no warning.
        ''' </summary>
        Private Shared ReadOnly ExtraResponsiveProofNames As IReadOnlyCollection(Of String) =
            New ReadOnlyCollection(Of String)(New List(Of String)(New String() {
                "DRAVOLIOContextMenu",
                "DRAVOLIODropDownMenu",
                "DRAVOLIOFlatActionButton",
                "DRAVOLIOPanelShell",
                "DRAVOLIOPanelShellDialog"
            }))

        ''' <summary>
        ''' Private constructor, so the class is used only through its Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Checks descriptor -> responsive item closure and visual-control Size/Measure contracts.
        ''' This is the guard for "every element consumes responsive Size/Layout for its
        ''' own measurement behavior".
        ''' </summary>
        Friend Shared Function VerifyCurrent() As DRAVOLIOSizeLayoutElementClosureReport
            ' The name map is built before any other check, so empty-name and duplicate findings
            ' come first in the report's list.
            Dim findings As New List(Of DRAVOLIOSizeLayoutElementClosureFinding)()
            Dim descriptors = DRAVOLIOComponentRegistry.Components
            Dim consumption = DRAVOLIOResponsiveLayoutConsumptionAuditor.AuditConsumption()
            Dim responsiveItems = If(consumption Is Nothing, Nothing, consumption.Items)
            Dim responsiveByName = BuildResponsiveNameMap(responsiveItems, findings)

            ' A null registry is treated like an empty one: the count is 0 and the EmptyRegistry
            ' error below is added.
            Dim descriptorCount As Integer = If(descriptors Is Nothing, 0, descriptors.Count)
            Dim visualControlCount As Integer = 0

            If descriptorCount = 0 Then
                findings.Add(DRAVOLIOSizeLayoutElementClosureFinding.[Error](
                    "DRAVOLIOSizeLayout.ElementClosure.EmptyRegistry",
                    "DRAVOLIOComponentRegistry",
                    "The component registry returned no descriptors; Size/Layout element closure cannot be trusted."))
            End If

            ' A missing audit, a missing item list and an empty list share one error. The closure
            ' flag is consulted only when items exist, so at most one of these two errors is
            ' added.
            If consumption Is Nothing OrElse responsiveItems Is Nothing OrElse responsiveItems.Count = 0 Then
                findings.Add(DRAVOLIOSizeLayoutElementClosureFinding.[Error](
                    "DRAVOLIOSizeLayout.ElementClosure.EmptyResponsiveManifest",
                    "DRAVOLIOResponsiveLayoutConsumptionAudit",
                    "The responsive consumption audit returned no items; descriptor-to-responsive closure cannot be trusted."))
            ElseIf Not consumption.IsClosedForResponsiveLockdown Then
                findings.Add(DRAVOLIOSizeLayoutElementClosureFinding.[Error](
                    "DRAVOLIOSizeLayout.ElementClosure.ResponsiveNotClosed",
                    "DRAVOLIOResponsiveLayoutConsumptionAudit",
                    "The responsive consumption audit contains pending/partial/unprotected items and cannot close Phase 2."))
            End If

            If descriptors IsNot Nothing Then
                For Each descriptor In descriptors
                    If descriptor Is Nothing Then
                        findings.Add(DRAVOLIOSizeLayoutElementClosureFinding.[Error](
                            "DRAVOLIOSizeLayout.ElementClosure.NullDescriptor",
                            "DRAVOLIOComponentRegistry",
                            "The component registry contains a null descriptor."))
                        Continue For
                    End If

                    Dim componentType = descriptor.ComponentType
                    ' Subject falls back to "<unknown>" when the type is null or its name is
                    ' blank, so every finding carries a non-empty subject.
                    Dim subject = If(componentType Is Nothing, String.Empty, componentType.Name)
                    If String.IsNullOrWhiteSpace(subject) Then subject = "<unknown>"

                    If componentType Is Nothing Then
                        findings.Add(DRAVOLIOSizeLayoutElementClosureFinding.[Error](
                            "DRAVOLIOSizeLayout.ElementClosure.NullComponentType",
                            subject,
                            "A registry descriptor has no ComponentType."))
                        ' With no type there is nothing to look up or contract-check, so the
                        ' descriptor gets only this error.
                        Continue For
                    End If

                    ' Lookup uses the simple type name, so two registered types sharing a name in
                    ' different namespaces both match the same responsive item.
                    If Not responsiveByName.ContainsKey(subject) Then
                        findings.Add(DRAVOLIOSizeLayoutElementClosureFinding.[Error](
                            "DRAVOLIOSizeLayout.ElementClosure.MissingResponsiveItem",
                            subject,
                            "The descriptor is missing from DRAVOLIOResponsiveLayoutConsumptionAudit; every registered element must have locked/profile/atomic responsive evidence."))
                    End If

                    ' Only concrete DRAVOLIOControlBase subclasses are counted and contract-checked.
                    ' Abstract types and non-control descriptors only need responsive evidence.
                    If GetType(DRAVOLIOControlBase).IsAssignableFrom(componentType) AndAlso Not componentType.IsAbstract Then
                        visualControlCount += 1
                        VerifyControlContracts(componentType, subject, findings)
                    End If
                Next
            End If

            ' Runs after the descriptor loop, so any UnregisteredResponsiveProof warnings follow
            ' the descriptor errors in the findings list.
            Dim extraProofCount = CountExtraResponsiveProofItems(responsiveByName, findings)

            ' Any finding, even a warning, suppresses the Closed info. If the only issue is one
            ' unlisted extra responsive item, the report holds that single warning and no Closed
            ' entry.
            If findings.Count = 0 Then
                findings.Add(DRAVOLIOSizeLayoutElementClosureFinding.Info(
                    "DRAVOLIOSizeLayout.ElementClosure.Closed",
                    "DRAVOLIOComponentRegistry",
                    "All registered descriptors map to responsive-consumption evidence, and every concrete registered DRAVOLIOControlBase element exposes both intrinsic-size and Friend-only layout-participant contracts."))
            End If

            Return New DRAVOLIOSizeLayoutElementClosureReport(
                descriptorCount,
                visualControlCount,
                If(responsiveItems Is Nothing, 0, responsiveItems.Count),
                extraProofCount,
                findings)
        End Function

        ''' <summary>
        ''' The two interface checks are independent, so a control implementing neither receives two
        ''' errors. IsAssignableFrom on the type means an implementation inherited from a base class
        ''' also counts.
        ''' </summary>
        Private Shared Sub VerifyControlContracts(componentType As Type, elementName As String, findings As IList(Of DRAVOLIOSizeLayoutElementClosureFinding))
            If Not GetType(IMASIntrinsicSizeContract).IsAssignableFrom(componentType) Then
                findings.Add(DRAVOLIOSizeLayoutElementClosureFinding.[Error](
                    "DRAVOLIOSizeLayout.ElementClosure.MissingIntrinsicContract",
                    elementName,
                    "Registered visual controls must implement IMASIntrinsicSizeContract so DRAVOLIOSize remains the primary measurement route."))
            End If

            If Not GetType(IMASLayoutParticipant).IsAssignableFrom(componentType) Then
                findings.Add(DRAVOLIOSizeLayoutElementClosureFinding.[Error](
                    "DRAVOLIOSizeLayout.ElementClosure.MissingLayoutParticipant",
                    elementName,
                    "Registered visual controls must implement Friend-only IMASLayoutParticipant so Composition fallback measurement stays typed and internal."))
            End If
        End Sub

        ''' <summary>
        ''' Item names are trimmed before use. Null items are skipped silently and blank names raise
        ''' an error. When a name repeats, the first item is kept and each later one raises a
        ''' DuplicateResponsiveItem error. A null list yields an empty map.
        ''' </summary>
        Private Shared Function BuildResponsiveNameMap(items As IReadOnlyList(Of DRAVOLIOResponsiveLayoutConsumptionItem),
                                                       findings As IList(Of DRAVOLIOSizeLayoutElementClosureFinding)) As Dictionary(Of String, DRAVOLIOResponsiveLayoutConsumptionItem)
            Dim map As New Dictionary(Of String, DRAVOLIOResponsiveLayoutConsumptionItem)(StringComparer.Ordinal)
            If items Is Nothing Then Return map

            For Each item In items
                If item Is Nothing Then Continue For
                Dim name = If(item.ComponentName, String.Empty).Trim()
                If String.IsNullOrWhiteSpace(name) Then
                    findings.Add(DRAVOLIOSizeLayoutElementClosureFinding.[Error](
                        "DRAVOLIOSizeLayout.ElementClosure.EmptyResponsiveItemName",
                        "DRAVOLIOResponsiveLayoutConsumptionAudit",
                        "A responsive consumption item has no component name."))
                    Continue For
                End If

                If map.ContainsKey(name) Then
                    findings.Add(DRAVOLIOSizeLayoutElementClosureFinding.[Error](
                        "DRAVOLIOSizeLayout.ElementClosure.DuplicateResponsiveItem",
                        name,
                        "A responsive consumption item is declared more than once; this would create ambiguous closure evidence."))
                    Continue For
                End If

                map.Add(name, item)
            Next

            Return map
        End Function

        ''' <summary>
        ''' Builds a set of registered simple type names, skipping null descriptors and types, then
        ''' counts every map key outside that set. For example, keys "DRAVOLIOPanelShell" and "Foo",
        ''' neither registered, give a count of 2 and one warning, for "Foo" only.
        ''' </summary>
        Private Shared Function CountExtraResponsiveProofItems(responsiveNames As IDictionary(Of String, DRAVOLIOResponsiveLayoutConsumptionItem),
                                                                findings As IList(Of DRAVOLIOSizeLayoutElementClosureFinding)) As Integer
            If responsiveNames Is Nothing Then Return 0

            Dim descriptorNames As New Dictionary(Of String, Boolean)(StringComparer.Ordinal)
            For Each descriptor In DRAVOLIOComponentRegistry.Components
                If descriptor Is Nothing OrElse descriptor.ComponentType Is Nothing Then Continue For
                Dim name = descriptor.ComponentType.Name
                ' Registered names may repeat, so the dictionary serves as a set, and this check
                ' keeps Add from throwing on a duplicate key.
                If Not descriptorNames.ContainsKey(name) Then descriptorNames.Add(name, True)
            Next

            Dim extras = 0
            For Each pair In responsiveNames
                If descriptorNames.ContainsKey(pair.Key) Then Continue For
                extras += 1

                If Not IsAllowedExtraResponsiveProofName(pair.Key) Then
                    findings.Add(DRAVOLIOSizeLayoutElementClosureFinding.Warning(
                        "DRAVOLIOSizeLayout.ElementClosure.UnregisteredResponsiveProof",
                        pair.Key,
                        "This responsive-consumption item is not a DRAVOLIOComponentRegistry descriptor. Keep it only if it is a deliberate family/system proof, not a second registry."))
                End If
            Next

            Return extras
        End Function

        ''' <summary>
        ''' Uses ordinal comparison, so a name that differs only in case from an allowed entry is
        ''' not accepted.
        ''' </summary>
        Private Shared Function IsAllowedExtraResponsiveProofName(name As String) As Boolean
            If String.IsNullOrWhiteSpace(name) Then Return False
            For Each allowed In ExtraResponsiveProofNames
                If String.Equals(allowed, name, StringComparison.Ordinal) Then Return True
            Next
            Return False
        End Function
    End Class

End Namespace
