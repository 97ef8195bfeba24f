' Gathers relation declarations from providers, taken from the explicit manifest or, when that
' yields none, from a reflection scan of this assembly. It sorts each declaration into one of
' three lists by checking its endpoints against DRAVOLIOComponentRegistry. Normal declarations
' need both endpoints registered, and external declarations need an unregistered source and a
' registered target. Everything else lands in the missing-endpoint list with a defect prefix on
' its description. The lists are copied into a DRAVOLIOComponentGraph whose queries search only
' effective or external relations, while DRAVOLIOContractRenderScope separately pairs a renderer
' name with a resolved contract once the renderer contract guard has validated them.
Option Strict On
Option Explicit On

#Region "Imports"

Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection

#End Region

Namespace ZenleNor.Architecture

'''<summary>
'''Builds an architecture-level graph of known DRAVOLIO component relations.
'''The graph is organizational and diagnostic; it is not a full visual containment inventory.
'''</summary>
Friend NotInheritable Class DRAVOLIOComponentGraphBuilder

    Friend Const RelationGraphScopeStatement As String =
        "Architecture-level ownership, hosting, opens, and uses relations only; not a full visual containment inventory."

    ''' <summary>
    ''' The rule stated here is enforced in AddExternalRelationIfTargetExists, which diverts an
    ''' external declaration whose source is registered into the missing-endpoint list.
    ''' </summary>
    Friend Const ExternalSourceScopeStatement As String =
        "External relation sources are deliberate outside triggers; registered DRAVOLIO sources must use normal relations."

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs discovery on every call and classifies each declaration once, so each non-Nothing
    ''' declaration ends up in exactly one of the three lists. List order follows provider order,
    ''' then each provider's own declaration order. Exceptions raised while discovering or creating
    ''' providers are not caught here and abort the whole build.
    ''' </summary>
    Friend Shared Function Build() As DRAVOLIOComponentGraph
        Dim relations As New List(Of DRAVOLIOComponentRelation)()
        Dim missingEndpointRelations As New List(Of DRAVOLIOComponentRelation)()
        Dim externalRelations As New List(Of DRAVOLIOExternalComponentRelation)()
        For Each declaration As DRAVOLIOComponentRelationDeclaration In DiscoverRelations()
            ' Nothing declarations are skipped rather than reported, so they never appear in any
            ' list.
            If declaration Is Nothing Then
                Continue For
            End If
            ' IsExternalSource is True only for declarations made through CreateExternal, so the
            ' factory a provider picks decides which validation rules apply.
            If declaration.IsExternalSource Then
                AddExternalRelationIfTargetExists(
                    externalRelations,
                    missingEndpointRelations,
                    declaration.SourceType,
                    declaration.TargetType,
                    declaration.Kind,
                    declaration.Description)
            Else
                AddRelationIfExists(
                    relations,
                    missingEndpointRelations,
                    declaration.SourceType,
                    declaration.TargetType,
                    declaration.Kind,
                    declaration.Description)
            End If
        Next
        ' The graph constructor copies these lists into arrays, so the builder's lists are not
        ' shared with the result.
        Return New DRAVOLIOComponentGraph(relations, missingEndpointRelations, externalRelations)
    End Function

    ''' <summary>
    ''' Flattens every provider's declarations into one list, keeping provider order and, within a
    ''' provider, enumeration order. A provider returning Nothing contributes nothing, and duplicate
    ''' declarations are kept as separate entries because no de-duplication happens here or in
    ''' Build. An exception from GetRelations or from enumerating its result propagates to Build's
    ''' caller.
    ''' </summary>
    Private Shared Function DiscoverRelations() As IEnumerable(Of DRAVOLIOComponentRelationDeclaration)
        Dim allRelations As New List(Of DRAVOLIOComponentRelationDeclaration)()
        Dim providers As IMASComponentRelationProvider() = DiscoverProviders()
        Dim providerIndex As Integer
        Dim providerDeclarations As IEnumerable(Of DRAVOLIOComponentRelationDeclaration)
        For providerIndex = 0 To providers.Length - 1
            providerDeclarations = providers(providerIndex).GetRelations()
            If providerDeclarations Is Nothing Then
                Continue For
            End If
            For Each declaration As DRAVOLIOComponentRelationDeclaration In providerDeclarations
                If declaration Is Nothing Then
                    Continue For
                End If
                allRelations.Add(declaration)
            Next
        Next
        Return allRelations
    End Function

    ''' <summary>
    ''' The manifest takes priority whenever it returns a non-empty list, and reflection is used
    ''' only when it returns Nothing or an empty list. The count includes Nothing entries, so a
    ''' manifest list holding only Nothing filters to an empty array and skips the fallback.
    ''' </summary>
    Private Shared Function DiscoverProviders() As IMASComponentRelationProvider()
        Dim manifestProviders As IReadOnlyList(Of IMASComponentRelationProvider) =
            DRAVOLIOArchitectureProviderManifest.GetComponentRelationProviders()
        If manifestProviders IsNot Nothing AndAlso manifestProviders.Count > 0 Then
            Return manifestProviders.Where(
                Function(provider As IMASComponentRelationProvider) provider IsNot Nothing).ToArray()
        End If
        ' The fallback is recorded before scanning, so the diagnostics show that the manifest was
        ' bypassed even if the scan later throws.
        DRAVOLIOArchitectureProviderDiscoveryDiagnostics.RecordReflectionFallback(
            "The explicit component relation manifest returned no providers.")
        Return DiscoverProvidersByReflectionFallback()
    End Function

    ''' <summary>
    ''' Scans only the assembly containing this builder for concrete classes implementing
    ''' IMASComponentRelationProvider, excluding DRAVOLIOArchitectureProviderManifest so it is never
    ''' instantiated as a provider. Each match is created through its parameterless constructor,
    ''' which may be non-public because CreateInstance is called with nonPublic set to True. A type
    ''' without such a constructor makes CreateInstance throw.
    ''' </summary>
    Private Shared Function DiscoverProvidersByReflectionFallback() As IMASComponentRelationProvider()
        Dim assembly As System.Reflection.Assembly = GetType(DRAVOLIOComponentGraphBuilder).Assembly
        Dim providerInterfaceType As Type = GetType(IMASComponentRelationProvider)
        Dim candidateTypes As IEnumerable(Of Type) =
            GetLoadableTypes(assembly, "component relation providers").Where(
                Function(t As Type)
                    Return t IsNot Nothing AndAlso
                        Not t.IsAbstract AndAlso
                        Not t.IsInterface AndAlso
                        providerInterfaceType.IsAssignableFrom(t) AndAlso
                        t IsNot GetType(DRAVOLIOArchitectureProviderManifest)
                End Function)
        ' Sorting by full name with ordinal comparison fixes the provider order across runs.
        ' Ordinal compares UTF-16 code units, so a name starting with 'Z' (90) sorts before one
        ' starting with 'a' (97).
        Dim orderedTypes As IEnumerable(Of Type) =
            candidateTypes.OrderBy(Function(t As Type) t.FullName, StringComparer.Ordinal)
        Dim providers As New List(Of IMASComponentRelationProvider)()
        For Each providerType As Type In orderedTypes
            Try
                Dim provider As IMASComponentRelationProvider =
                    TryCast(Activator.CreateInstance(providerType, True), IMASComponentRelationProvider)
                If provider IsNot Nothing Then
                    providers.Add(provider)
                End If
            Catch ex As Exception
                ' The first failed construction stops the scan and is rethrown with the provider's
                ' full name, so one broken provider fails discovery instead of being skipped.
                Throw New InvalidOperationException(
                    "Failed to create DRAVOLIO component relation provider: " & providerType.FullName,
                    ex)
            End Try
        Next
        Return providers.ToArray()
    End Function

    ''' <summary>
    ''' Returns all types of the assembly, or, when some fail to load, only the ones that did load.
    ''' ReflectionTypeLoadException.Types holds Nothing in place of each failed type, and those
    ''' entries are filtered out. The failure is recorded under the given scope label instead of
    ''' being rethrown.
    ''' </summary>
    Private Shared Function GetLoadableTypes(assembly As System.Reflection.Assembly, scope As String) As IEnumerable(Of Type)
        If assembly Is Nothing Then
            Return Array.Empty(Of Type)()
        End If
        Try
            Return assembly.GetTypes()
        Catch ex As ReflectionTypeLoadException
            DRAVOLIOArchitectureProviderDiscoveryDiagnostics.RecordReflectionTypeLoadFailure(scope, ex)
            Return ex.Types.Where(Function(t As Type) t IsNot Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Adds a normal relation only when both endpoints are non-Nothing and registered; otherwise
    ''' the declaration goes to the missing-endpoint list with a prefix naming the missing side. For
    ''' example, a registered source with an unregistered target and description "X" yields "Missing
    ''' registered target endpoint. X".
    ''' </summary>
    Private Shared Sub AddRelationIfExists(
        relations As List(Of DRAVOLIOComponentRelation),
        missingEndpointRelations As List(Of DRAVOLIOComponentRelation),
        sourceType As Type,
        targetType As Type,
        kind As DRAVOLIOComponentRelationKind,
        description As String)
        ' A Nothing endpoint is reported before any registry lookup. The flags passed here mean
        ' only non-Nothing, so a non-Nothing but unregistered partner is not named as missing in
        ' this case.
        If sourceType Is Nothing OrElse targetType Is Nothing Then
            If missingEndpointRelations IsNot Nothing Then
                missingEndpointRelations.Add(
                    New DRAVOLIOComponentRelation(
                        sourceType,
                        targetType,
                        kind,
                        BuildMissingEndpointDescription(description,
                                                        sourceType IsNot Nothing,
                                                        targetType IsNot Nothing)))
            End If
            Return
        End If
        Dim sourceRegistered As Boolean = IsRegisteredComponent(sourceType)
        Dim targetRegistered As Boolean = IsRegisteredComponent(targetType)
        If Not sourceRegistered OrElse Not targetRegistered Then
            If missingEndpointRelations IsNot Nothing Then
                missingEndpointRelations.Add(
                    New DRAVOLIOComponentRelation(
                        sourceType,
                        targetType,
                        kind,
                        BuildMissingEndpointDescription(description,
                                                        sourceRegistered,
                                                        targetRegistered)))
            End If
            Return
        End If
        ' Relations that pass keep their description unchanged, including Nothing.
        relations.Add(New DRAVOLIOComponentRelation(sourceType, targetType, kind, description))
    End Sub

    ''' <summary>
    ''' Reverses the source rule of AddRelationIfExists: an external relation is accepted only when
    ''' its source is not a registered component and its target is. Checks run in the order Nothing
    ''' endpoints, registered source, unregistered target. A registered source paired with an
    ''' unregistered target is therefore reported only for its source.
    ''' </summary>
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
                        BuildMissingEndpointDescription(description,
                                                        sourceType IsNot Nothing,
                                                        targetType IsNot Nothing)))
            End If
            Return
        End If
        Dim sourceRegistered As Boolean = IsRegisteredComponent(sourceType)
        Dim targetRegistered As Boolean = IsRegisteredComponent(targetType)
        If sourceRegistered Then
            If missingEndpointRelations IsNot Nothing Then
                ' A Nothing description becomes an empty string, and the message then ends with
                ' the space after its second sentence.
                missingEndpointRelations.Add(
                    New DRAVOLIOComponentRelation(
                        sourceType,
                        targetType,
                        kind,
                        "External relation source is already a registered DRAVOLIO architectural component. " &
                        "Use DRAVOLIOComponentRelationDeclaration.Create(...) for registered DRAVOLIO sources. " &
                        If(description, String.Empty)))
            End If
            Return
        End If
        If Not targetRegistered Then
            If missingEndpointRelations IsNot Nothing Then
                missingEndpointRelations.Add(
                    New DRAVOLIOComponentRelation(
                        sourceType,
                        targetType,
                        kind,
                        "External relation target is not registered. " &
                        If(description, String.Empty)))
            End If
            Return
        End If
        ' With a Nothing target list a valid external relation is not recorded anywhere; Build
        ' always passes a list.
        If externalRelations IsNot Nothing Then
            externalRelations.Add(New DRAVOLIOExternalComponentRelation(sourceType,
                                                                   targetType,
                                                                   kind,
                                                                   description))
        End If
    End Sub

    ''' <summary>
    ''' Matches by Type reference, so only the exact registered type counts, and a base or derived
    ''' type of a registered component is treated as unregistered. Each call scans the whole
    ''' registry, and Build makes two calls per non-Nothing endpoint pair, so cost grows with
    ''' declarations times registered components.
    ''' </summary>
    Private Shared Function IsRegisteredComponent(componentType As Type) As Boolean
        Return componentType IsNot Nothing AndAlso
            DRAVOLIOComponentRegistry.Components.Any(
                Function(x As DRAVOLIOComponentDescriptor)
                    Return x IsNot Nothing AndAlso
                        x.ComponentType Is componentType
                End Function)
    End Function

    ''' <summary>
    ''' Every caller passes at least one False flag, so the final branch means only the target is
    ''' missing. A description that is Nothing, empty or whitespace is dropped; otherwise it follows
    ''' the defect after one space.
    ''' </summary>
    Private Shared Function BuildMissingEndpointDescription(description As String,
                                                            sourceExists As Boolean,
                                                            targetExists As Boolean) As String
        Dim defect As String
        If Not sourceExists AndAlso Not targetExists Then
            defect = "Missing registered source and target endpoint."
        ElseIf Not sourceExists Then
            defect = "Missing registered source endpoint."
        Else
            defect = "Missing registered target endpoint."
        End If
        If String.IsNullOrWhiteSpace(description) Then
            Return defect
        End If
        Return defect & " " & description
    End Function

End Class

'''<summary>
'''Provider-facing component relation declaration. Immutable contract/report data only.
'''</summary>
Friend NotInheritable Class DRAVOLIOComponentRelationDeclaration

    ''' <summary>
    ''' The private constructor forces callers through Create or CreateExternal, so IsExternalSource
    ''' always matches the factory used. No argument is validated here; Nothing endpoints are
    ''' accepted and only reported when Build classifies the declaration.
    ''' </summary>
    Private Sub New(sourceType As Type,
                    targetType As Type,
                    kind As DRAVOLIOComponentRelationKind,
                    description As String,
                    isExternalSource As Boolean)
        _SourceType = sourceType
        _TargetType = targetType
        _Kind = kind
        _Description = description
        _IsExternalSource = isExternalSource
    End Sub

    ''' <summary>
    ''' Declares a relation between two registered components; Build accepts it only if both
    ''' endpoints are found in the registry.
    ''' </summary>
    Friend Shared Function Create(sourceType As Type,
                                  targetType As Type,
                                  kind As DRAVOLIOComponentRelationKind,
                                  description As String) As DRAVOLIOComponentRelationDeclaration
        Return New DRAVOLIOComponentRelationDeclaration(sourceType,
                                                   targetType,
                                                   kind,
                                                   description,
                                                   False)
    End Function

    ''' <summary>
    ''' Declares a relation triggered from outside the registry; Build accepts it only if the source
    ''' is not registered and the target is.
    ''' </summary>
    Friend Shared Function CreateExternal(sourceType As Type,
                                          targetType As Type,
                                          kind As DRAVOLIOComponentRelationKind,
                                          description As String) As DRAVOLIOComponentRelationDeclaration
        Return New DRAVOLIOComponentRelationDeclaration(sourceType,
                                                   targetType,
                                                   kind,
                                                   description,
                                                   True)
    End Function

    Private _SourceType As Type
    Friend ReadOnly Property SourceType() As Type
        Get
            Return _SourceType
        End Get
    End Property

    Private _TargetType As Type
    Friend ReadOnly Property TargetType() As Type
        Get
            Return _TargetType
        End Get
    End Property

    Private _Kind As DRAVOLIOComponentRelationKind
    Friend ReadOnly Property Kind() As DRAVOLIOComponentRelationKind
        Get
            Return _Kind
        End Get
    End Property

    Private _Description As String
    Friend ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property

    Private _IsExternalSource As Boolean
    Friend ReadOnly Property IsExternalSource() As Boolean
        Get
            Return _IsExternalSource
        End Get
    End Property

End Class

'''<summary>
'''Immutable component relation contract/report data. Not a rendering model.
'''</summary>
Friend NotInheritable Class DRAVOLIOComponentRelation

    ''' <summary>
    ''' Nothing is validated here. Build also uses this type for missing-endpoint entries, whose
    ''' source or target may be Nothing, and the description is stored as given, Nothing included.
    ''' </summary>
    Friend Sub New(sourceType As Type,
                   targetType As Type,
                   relationKind As DRAVOLIOComponentRelationKind,
                   description As String)
        _SourceType = sourceType
        _TargetType = targetType
        _RelationKind = relationKind
        _Description = description
    End Sub

    Private _SourceType As Type
    Friend ReadOnly Property SourceType() As Type
        Get
            Return _SourceType
        End Get
    End Property

    Private _TargetType As Type
    Friend ReadOnly Property TargetType() As Type
        Get
            Return _TargetType
        End Get
    End Property

    Private _RelationKind As DRAVOLIOComponentRelationKind
    Friend ReadOnly Property RelationKind() As DRAVOLIOComponentRelationKind
        Get
            Return _RelationKind
        End Get
    End Property

    Private _Description As String
    Friend ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property

    ''' <summary>
    ''' Uses the short type Name, so types of the same name in different namespaces print
    ''' identically, and the description is left out. A Nothing endpoint prints as &lt;null&gt;, so
    ''' a Nothing source gives "&lt;null&gt; --[K]--&gt; B".
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sourceName As String = If(SourceType Is Nothing, "<null>", SourceType.Name)
        Dim targetName As String = If(TargetType Is Nothing, "<null>", TargetType.Name)
        Return sourceName & " --[" & RelationKind.ToString() & "]--> " & targetName
    End Function

End Class

'''<summary>
'''Immutable deliberate external source relation contract/report data.
'''</summary>
Friend NotInheritable Class DRAVOLIOExternalComponentRelation

    Friend Sub New(sourceType As Type,
                   targetType As Type,
                   relationKind As DRAVOLIOComponentRelationKind,
                   description As String)
        _SourceType = sourceType
        _TargetType = targetType
        _RelationKind = relationKind
        ' Unlike DRAVOLIOComponentRelation, a Nothing description is normalized to an empty string
        ' here.
        _Description = If(description, String.Empty)
    End Sub

    Private _SourceType As Type
    Friend ReadOnly Property SourceType() As Type
        Get
            Return _SourceType
        End Get
    End Property

    Private _TargetType As Type
    Friend ReadOnly Property TargetType() As Type
        Get
            Return _TargetType
        End Get
    End Property

    Private _RelationKind As DRAVOLIOComponentRelationKind
    Friend ReadOnly Property RelationKind() As DRAVOLIOComponentRelationKind
        Get
            Return _RelationKind
        End Get
    End Property

    Private _Description As String
    Friend ReadOnly Property Description() As String
        Get
            Return _Description
        End Get
    End Property

    ''' <summary>
    ''' Differs from the normal relation format only by the External prefix inside the brackets,
    ''' which keeps the two kinds distinguishable in mixed output.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim sourceName As String = If(SourceType Is Nothing, "<null>", SourceType.Name)
        Dim targetName As String = If(TargetType Is Nothing, "<null>", TargetType.Name)
        Return sourceName & " --[External " & RelationKind.ToString() & "]--> " & targetName
    End Function

End Class

'''<summary>
'''Architecture-level graph of effective DRAVOLIO component relations.
'''Not a full visual containment inventory.
'''</summary>
Friend NotInheritable Class DRAVOLIOComponentGraph

    ''' <summary>
    ''' These fields hold arrays built in the constructor and are never Nothing, so the query
    ''' methods can enumerate them without checks.
    ''' </summary>
    Private ReadOnly _relations As IReadOnlyList(Of DRAVOLIOComponentRelation)
    Private ReadOnly _missingEndpointRelations As IReadOnlyList(Of DRAVOLIOComponentRelation)
    Private ReadOnly _externalRelations As IReadOnlyList(Of DRAVOLIOExternalComponentRelation)

    ''' <summary>
    ''' Missing-endpoint and external lists default to empty.
    ''' </summary>
    Friend Sub New(relations As IEnumerable(Of DRAVOLIOComponentRelation))
        Me.New(relations, Nothing, Nothing)
    End Sub

    Friend Sub New(relations As IEnumerable(Of DRAVOLIOComponentRelation),
                   missingEndpointRelations As IEnumerable(Of DRAVOLIOComponentRelation))
        Me.New(relations, missingEndpointRelations, Nothing)
    End Sub

    ''' <summary>
    ''' Each input is copied with ToArray after removing Nothing entries, so later changes to the
    ''' caller's collections do not reach the graph and every property returns a non-Nothing list.
    ''' Passing Nothing for any input yields an empty list, not an error.
    ''' </summary>
    Friend Sub New(relations As IEnumerable(Of DRAVOLIOComponentRelation),
                   missingEndpointRelations As IEnumerable(Of DRAVOLIOComponentRelation),
                   externalRelations As IEnumerable(Of DRAVOLIOExternalComponentRelation))
        If relations Is Nothing Then
            _relations = Array.Empty(Of DRAVOLIOComponentRelation)()
        Else
            _relations = relations.Where(Function(x As DRAVOLIOComponentRelation) x IsNot Nothing).ToArray()
        End If
        If missingEndpointRelations Is Nothing Then
            _missingEndpointRelations = Array.Empty(Of DRAVOLIOComponentRelation)()
        Else
            _missingEndpointRelations = missingEndpointRelations.Where(
                Function(x As DRAVOLIOComponentRelation) x IsNot Nothing).ToArray()
        End If
        If externalRelations Is Nothing Then
            _externalRelations = Array.Empty(Of DRAVOLIOExternalComponentRelation)()
        Else
            _externalRelations = externalRelations.Where(
                Function(x As DRAVOLIOExternalComponentRelation) x IsNot Nothing).ToArray()
        End If
    End Sub

    Friend ReadOnly Property Relations() As IReadOnlyList(Of DRAVOLIOComponentRelation)
        Get
            Return _relations
        End Get
    End Property

    Friend ReadOnly Property MissingEndpointRelations() As IReadOnlyList(Of DRAVOLIOComponentRelation)
        Get
            Return _missingEndpointRelations
        End Get
    End Property

    Friend ReadOnly Property ExternalRelations() As IReadOnlyList(Of DRAVOLIOExternalComponentRelation)
        Get
            Return _externalRelations
        End Get
    End Property

    ''' <summary>
    ''' Searches only effective relations, not external or missing-endpoint ones, matching the
    ''' source by Type reference. Each call scans the whole list and returns a new array. For a
    ''' graph from Build, passing Nothing returns an empty result because stored relations always
    ''' have both endpoints.
    ''' </summary>
    Friend Function GetOutgoing(type As Type) As IReadOnlyList(Of DRAVOLIOComponentRelation)
        Return _relations.Where(Function(x As DRAVOLIOComponentRelation) x.SourceType Is type).ToArray()
    End Function

    ''' <summary>
    ''' Incoming counterpart of GetOutgoing with the same scope and matching rules, comparing
    ''' TargetType instead.
    ''' </summary>
    Friend Function GetIncoming(type As Type) As IReadOnlyList(Of DRAVOLIOComponentRelation)
        Return _relations.Where(Function(x As DRAVOLIOComponentRelation) x.TargetType Is type).ToArray()
    End Function

    Friend Function FindRelations(kind As DRAVOLIOComponentRelationKind) As IReadOnlyList(Of DRAVOLIOComponentRelation)
        Return _relations.Where(Function(x As DRAVOLIOComponentRelation) x.RelationKind = kind).ToArray()
    End Function

    ''' <summary>
    ''' Only external relations are searched; FindRelations never returns them.
    ''' </summary>
    Friend Function FindExternalRelations(kind As DRAVOLIOComponentRelationKind) As IReadOnlyList(Of DRAVOLIOExternalComponentRelation)
        Return _externalRelations.Where(
            Function(x As DRAVOLIOExternalComponentRelation) x.RelationKind = kind).ToArray()
    End Function

End Class

'''<summary>
'''Planning helper for building a component render scope after contract resolution.
'''</summary>
Friend NotInheritable Class DRAVOLIOContractRenderScope

    Private ReadOnly _rendererName As String
    Private ReadOnly _contract As DRAVOLIOResolvedComponentContract

    ''' <summary>
    ''' Runs after the static factories' guard validation, then checks the name and contract again
    ''' and calls AssertConsumable before storing anything, so a scope is returned only if none of
    ''' these steps throws. The stored name is trimmed, while the guard received it untrimmed.
    ''' </summary>
    Private Sub New(rendererName As String,
                    contract As DRAVOLIOResolvedComponentContract)
        If String.IsNullOrWhiteSpace(rendererName) Then
            Throw New ArgumentException("Renderer name is required.", NameOf(rendererName))
        End If
        If contract Is Nothing Then
            Throw New ArgumentNullException(NameOf(contract))
        End If
        contract.AssertConsumable()
        _rendererName = rendererName.Trim()
        _contract = contract
    End Sub

    Friend ReadOnly Property RendererName() As String
        Get
            Return _rendererName
        End Get
    End Property

    Friend ReadOnly Property Contract() As DRAVOLIOResolvedComponentContract
        Get
            Return _contract
        End Get
    End Property

    ''' <summary>
    ''' Validates the renderer contract and the required layers through
    ''' DRAVOLIORendererContractGuard before constructing the scope. The layers are not stored, so
    ''' later layer needs go through RequireLayer or RequireAnyLayer.
    ''' </summary>
    Friend Shared Function ForRenderer(rendererName As String,
                                       contract As DRAVOLIOResolvedComponentContract,
                                       ParamArray requiredLayers() As DRAVOLIORenderLayer) As DRAVOLIOContractRenderScope
        DRAVOLIORendererContractGuard.ValidateRendererContract(rendererName, contract, requiredLayers)
        Return New DRAVOLIOContractRenderScope(rendererName, contract)
    End Function

    ''' <summary>
    ''' Same as ForRenderer, but the expected component type is also handed to the guard.
    ''' </summary>
    Friend Shared Function ForComponent(rendererName As String,
                                        contract As DRAVOLIOResolvedComponentContract,
                                        expectedComponentType As Type,
                                        ParamArray requiredLayers() As DRAVOLIORenderLayer) As DRAVOLIOContractRenderScope
        DRAVOLIORendererContractGuard.ValidateRendererContractForComponent(
            rendererName,
            contract,
            expectedComponentType,
            requiredLayers)
        Return New DRAVOLIOContractRenderScope(rendererName, contract)
    End Function

    ''' <summary>
    ''' TComponent must implement IMASArchitecturalComponent and is passed on as its runtime Type.
    ''' </summary>
    Friend Shared Function ForComponent(Of TComponent As IMASArchitecturalComponent)(
                                       rendererName As String,
                                       contract As DRAVOLIOResolvedComponentContract,
                                       ParamArray requiredLayers() As DRAVOLIORenderLayer) As DRAVOLIOContractRenderScope
        Return ForComponent(rendererName, contract, GetType(TComponent), requiredLayers)
    End Function

    ''' <summary>
    ''' Layer checks after construction use the trimmed renderer name stored by the constructor.
    ''' </summary>
    Friend Sub RequireLayer(layer As DRAVOLIORenderLayer)
        DRAVOLIORendererContractGuard.RequireLayer(_rendererName, _contract, layer)
    End Sub

    Friend Sub RequireAnyLayer(ParamArray layers() As DRAVOLIORenderLayer)
        DRAVOLIORendererContractGuard.RequireAnyLayer(_rendererName, _contract, layers)
    End Sub

    ''' <summary>
    ''' Combines the trimmed renderer name with the guard's explanation of the contract.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return _rendererName & " -> " & DRAVOLIORendererContractGuard.ExplainContract(_contract)
    End Function

End Class

End Namespace
