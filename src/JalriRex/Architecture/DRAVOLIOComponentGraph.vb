' Keeps three fixed lists of component relations: edges whose endpoints are both registered, edges
' with an endpoint missing from the registry, and edges that leave the core registry. It answers
' filtered queries over the first and third lists. Every constructor overload passes through the
' three-argument one. That constructor copies each input into a new array, so later changes to the
' caller's collection do not show through. Each query does a linear scan and returns a new array
' on every call.
Namespace JalriRex.Architecture

    ''' <summary>
    ''' Read-only view over registry-backed component relations.
    ''' Mutation happens only inside DRAVOLIOComponentGraphBuilder.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentGraph

        Private ReadOnly _relations As IReadOnlyList(Of DRAVOLIOComponentRelation)
        Private ReadOnly _missingEndpointRelations As IReadOnlyList(Of DRAVOLIOComponentRelation)
        Private ReadOnly _externalRelations As IReadOnlyList(Of DRAVOLIOExternalComponentRelation)

        Friend Sub New(relations As IEnumerable(Of DRAVOLIOComponentRelation))
            Me.New(relations, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' The two-argument form passes Nothing for the external relations, which the main
        ''' constructor turns into an empty list.
        ''' </summary>
        Friend Sub New(relations As IEnumerable(Of DRAVOLIOComponentRelation),
                       missingEndpointRelations As IEnumerable(Of DRAVOLIOComponentRelation))
            Me.New(relations, missingEndpointRelations, Nothing)
        End Sub

        Friend Sub New(relations As IEnumerable(Of DRAVOLIOComponentRelation),
                       missingEndpointRelations As IEnumerable(Of DRAVOLIOComponentRelation),
                       externalRelations As IEnumerable(Of DRAVOLIOExternalComponentRelation))
            ' A null collection becomes an empty array, so none of the three properties ever
            ' returns Nothing. Null items are also dropped: passing {a, Nothing, b} stores {a, b}.
            If relations Is Nothing Then
                _relations = Array.Empty(Of DRAVOLIOComponentRelation)()
            Else
                _relations = relations.
                    Where(Function(x) x IsNot Nothing).
                    ToArray()
            End If

            If missingEndpointRelations Is Nothing Then
                _missingEndpointRelations = Array.Empty(Of DRAVOLIOComponentRelation)()
            Else
                _missingEndpointRelations = missingEndpointRelations.
                    Where(Function(x) x IsNot Nothing).
                    ToArray()
            End If

            If externalRelations Is Nothing Then
                _externalRelations = Array.Empty(Of DRAVOLIOExternalComponentRelation)()
            Else
                _externalRelations = externalRelations.
                    Where(Function(x) x IsNot Nothing).
                    ToArray()
            End If
        End Sub

        Friend ReadOnly Property Relations As IReadOnlyList(Of DRAVOLIOComponentRelation)
            Get
                Return _relations
            End Get
        End Property

        Friend ReadOnly Property MissingEndpointRelations As IReadOnlyList(Of DRAVOLIOComponentRelation)
            Get
                Return _missingEndpointRelations
            End Get
        End Property

        Friend ReadOnly Property ExternalRelations As IReadOnlyList(Of DRAVOLIOExternalComponentRelation)
            Get
                Return _externalRelations
            End Get
        End Property

        ''' <summary>
        ''' Matching uses Is, which is reference identity on Type, so only the exact type matches. A
        ''' base type or an interface of the source finds no edges. Missing-endpoint and external
        ''' relations are never searched here or in GetIncoming.
        ''' </summary>
        Friend Function GetOutgoing(type As Type) As IReadOnlyList(Of DRAVOLIOComponentRelation)
            Return _relations.
                Where(Function(x) x.SourceType Is type).
                ToArray()
        End Function

        Friend Function GetIncoming(type As Type) As IReadOnlyList(Of DRAVOLIOComponentRelation)
            Return _relations.
                Where(Function(x) x.TargetType Is type).
                ToArray()
        End Function

        ''' <summary>
        ''' Only the resolved relations are filtered, and their order is kept. External edges of the
        ''' same kind come from FindExternalRelations, and broken edges are never returned by kind.
        ''' </summary>
        Friend Function FindRelations(kind As DRAVOLIOComponentRelationKind) As IReadOnlyList(Of DRAVOLIOComponentRelation)
            Return _relations.
                Where(Function(x) x.RelationKind = kind).
                ToArray()
        End Function

        Friend Function FindExternalRelations(kind As DRAVOLIOComponentRelationKind) As IReadOnlyList(Of DRAVOLIOExternalComponentRelation)
            Return _externalRelations.
                Where(Function(x) x.RelationKind = kind).
                ToArray()
        End Function

    End Class

End Namespace
