' Builds a DRAVOLIOComponentGraph from a fixed set of relations between types, checking endpoints
' against DRAVOLIOComponentRegistry.Components. Build creates three empty lists and fills them
' through the overlay, list and composite groups in that order. That order becomes the order of
' edges in the graph and in its report. An ordinary relation goes into the resolved list only when
' both of its types are registered. An external relation needs only its target registered. Any
' relation that fails its check goes to the missing-endpoint list with a prefix naming the missing
' side, so it is kept rather than dropped.
Namespace JalriRex.Architecture

    ''' <summary>
    ''' Builds the component graph from declared architecture relations.
    ''' The graph is deliberately conservative: it records stable structural
    ''' relationships without inventing runtime behavior.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentGraphBuilder

        ''' <summary>
        ''' The private constructor leaves only the shared members usable.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Each call reads the registry again and returns a new graph, so the result reflects the
        ''' registry's contents at the time of the call.
        ''' </summary>
        Friend Shared Function Build() As DRAVOLIOComponentGraph
            Dim relations As New List(Of DRAVOLIOComponentRelation)()
            Dim missingEndpointRelations As New List(Of DRAVOLIOComponentRelation)()
            Dim externalRelations As New List(Of DRAVOLIOExternalComponentRelation)()

            BuildOverlayRelations(relations, missingEndpointRelations, externalRelations)
            BuildListRelations(relations, missingEndpointRelations)
            BuildCompositeRelations(relations, missingEndpointRelations)

            Return New DRAVOLIOComponentGraph(relations, missingEndpointRelations, externalRelations)
        End Function

        Private Shared Sub BuildOverlayRelations(
            relations As List(Of DRAVOLIOComponentRelation),
            missingEndpointRelations As List(Of DRAVOLIOComponentRelation),
            externalRelations As List(Of DRAVOLIOExternalComponentRelation))

            AddRelationIfExists(
                relations,
                missingEndpointRelations,
                GetType(Components.DRAVOLIOComboBox),
                GetType(Components.ListPopup.DRAVOLIODropDownListFloatContract),
                DRAVOLIOComponentRelationKind.Opens,
                "ComboBox opens dropdown list float contract.")

            ' Only the target is looked up in the registry. If the target is unregistered, the
            ' edge is recorded as a plain DRAVOLIOComponentRelation among the missing-endpoint
            ' relations, not as an external one.
            AddExternalRelationIfTargetExists(
                externalRelations,
                missingEndpointRelations,
                GetType(WinForms.DRAVOLIOMenuButton),
                GetType(DRAVOLIODropDownMenuFloatContract),
                DRAVOLIOComponentRelationKind.Opens,
                "WinForms DRAVOLIOMenuButton trigger opens dropdown menu float contract.")

            ' Both endpoints are float contract types. Unless both appear in
            ' DRAVOLIOComponentRegistry.Components, this edge is recorded as broken.
            AddRelationIfExists(
                relations,
                missingEndpointRelations,
                GetType(DRAVOLIOContextMenuFloatContract),
                GetType(DRAVOLIODropDownMenuFloatContract),
                DRAVOLIOComponentRelationKind.Uses,
                "ContextMenu uses the dropdown menu float rendering/runtime path.")

        End Sub

        Private Shared Sub BuildListRelations(
            relations As List(Of DRAVOLIOComponentRelation),
            missingEndpointRelations As List(Of DRAVOLIOComponentRelation))
            ' Both list edges share the same source. If DRAVOLIOFileBrowser is unregistered, both
            ' go to the missing-endpoint list, each with the source prefix.
            AddRelationIfExists(
                relations,
                missingEndpointRelations,
                GetType(Components.DRAVOLIOFileBrowser),
                GetType(Components.DRAVOLIOListView),
                DRAVOLIOComponentRelationKind.Contains,
                "File browser contains list view.")

            AddRelationIfExists(
                relations,
                missingEndpointRelations,
                GetType(Components.DRAVOLIOFileBrowser),
                GetType(Components.DRAVOLIOTreeView),
                DRAVOLIOComponentRelationKind.Contains,
                "File browser contains tree view.")

        End Sub

        Private Shared Sub BuildCompositeRelations(
            relations As List(Of DRAVOLIOComponentRelation),
            missingEndpointRelations As List(Of DRAVOLIOComponentRelation))
            AddRelationIfExists(
                relations,
                missingEndpointRelations,
                GetType(DRAVOLIOFilePickerFloatContract),
                GetType(Components.DRAVOLIOFilePickerControl),
                DRAVOLIOComponentRelationKind.Hosts,
                "Float architecture contract hosts FilePicker control as its content root.")

            ' The CompositeChild edges from DRAVOLIOFilePickerControl are checked on their own. A
            ' registered browser with an unregistered navigation bar gives one resolved edge and
            ' one broken edge.
            AddRelationIfExists(
                relations,
                missingEndpointRelations,
                GetType(Components.DRAVOLIOFilePickerControl),
                GetType(Components.DRAVOLIOFileBrowser),
                DRAVOLIOComponentRelationKind.CompositeChild,
                "Picker contains browser.")

            AddRelationIfExists(
                relations,
                missingEndpointRelations,
                GetType(Components.DRAVOLIOFilePickerControl),
                GetType(Components.DRAVOLIOFilePickerNavigationBar),
                DRAVOLIOComponentRelationKind.CompositeChild,
                "Picker contains navigation bar.")

        End Sub

        ''' <summary>
        ''' Worked case: source registered and target not gives sourceExists True and targetExists
        ''' False. The edge is added to the missing-endpoint list with the description "Missing
        ''' registered target endpoint. File browser contains tree view." and the resolved list is
        ''' left unchanged.
        ''' </summary>
        Private Shared Sub AddRelationIfExists(
            relations As List(Of DRAVOLIOComponentRelation),
            missingEndpointRelations As List(Of DRAVOLIOComponentRelation),
            sourceType As Type,
            targetType As Type,
            kind As DRAVOLIOComponentRelationKind,
            description As String)

            ' A null endpoint returns before any registry lookup. Nullness serves as the exists
            ' flags, so a null source reads as a missing registered source.
            If sourceType Is Nothing OrElse targetType Is Nothing Then
                If missingEndpointRelations IsNot Nothing Then
                    missingEndpointRelations.Add(
                        New DRAVOLIOComponentRelation(
                            sourceType,
                            targetType,
                            kind,
                            BuildMissingEndpointDescription(description, sourceType IsNot Nothing, targetType IsNot Nothing)))
                End If

                Return
            End If

            ' Both lookups always run, even when the first one fails, so the description can say
            ' whether one side or both sides are missing.
            Dim sourceExists = IsRegisteredComponent(sourceType)
            Dim targetExists = IsRegisteredComponent(targetType)

            If Not sourceExists OrElse Not targetExists Then
                If missingEndpointRelations IsNot Nothing Then
                    missingEndpointRelations.Add(
                        New DRAVOLIOComponentRelation(
                            sourceType,
                            targetType,
                            kind,
                            BuildMissingEndpointDescription(description, sourceExists, targetExists)))
                End If

                Return
            End If

            ' Nothing removes duplicates, so declaring the same relation twice produces two
            ' identical edges.
            relations.Add(New DRAVOLIOComponentRelation(sourceType, targetType, kind, description))
        End Sub

        Private Shared Sub AddExternalRelationIfTargetExists(
            externalRelations As List(Of DRAVOLIOExternalComponentRelation),
            missingEndpointRelations As List(Of DRAVOLIOComponentRelation),
            sourceType As Type,
            targetType As Type,
            kind As DRAVOLIOComponentRelationKind,
            description As String)
            If sourceType Is Nothing OrElse targetType Is Nothing Then
                If missingEndpointRelations IsNot Nothing Then
                    missingEndpointRelations.Add(
                        New DRAVOLIOComponentRelation(
                            sourceType,
                            targetType,
                            kind,
                            BuildMissingEndpointDescription(description, sourceType IsNot Nothing, targetType IsNot Nothing)))
                End If

                Return
            End If

            ' Unlike AddRelationIfExists, the source type is never checked against the registry.
            If Not IsRegisteredComponent(targetType) Then
                If missingEndpointRelations IsNot Nothing Then
                    missingEndpointRelations.Add(
                        New DRAVOLIOComponentRelation(
                            sourceType,
                            targetType,
                            kind,
                            "External relation target is not registered. " & If(description, String.Empty)))
                End If

                Return
            End If

            ' When no external list is passed, an external relation that passes its check is
            ' recorded nowhere.
            If externalRelations IsNot Nothing Then
                externalRelations.Add(
                    New DRAVOLIOExternalComponentRelation(
                        sourceType,
                        targetType,
                        kind,
                        description))
            End If
        End Sub

        ''' <summary>
        ''' Linear scan over the registry that skips null entries and matches the exact Type by
        ''' reference. A derived or base type does not count as registered.
        ''' </summary>
        Private Shared Function IsRegisteredComponent(componentType As Type) As Boolean
            If componentType Is Nothing Then Return False

            Return DRAVOLIOComponentRegistry.Components.
                Any(Function(x) x IsNot Nothing AndAlso x.ComponentType Is componentType)
        End Function

        Private Shared Function BuildMissingEndpointDescription(
            description As String,
            sourceExists As Boolean,
            targetExists As Boolean) As String
            Dim prefix As String

            ' Callers only reach this function with at least one flag False. The final Else
            ' therefore means the source exists and the target does not.
            If Not sourceExists AndAlso Not targetExists Then
                prefix = "Missing registered source and target endpoint."
            ElseIf Not sourceExists Then
                prefix = "Missing registered source endpoint."
            Else
                prefix = "Missing registered target endpoint."
            End If

            ' A blank or whitespace description returns the prefix alone, with no trailing space.
            If String.IsNullOrWhiteSpace(description) Then
                Return prefix
            End If

            Return prefix & " " & description
        End Function

    End Class

End Namespace
