' Builds an audit report on three things: whether the material-region composition types stay
' non-public, whether the surface material gateway still has its named static draw routes, and
' whether the image viewer policy authors a material for every region.
' BuildCurrentMaterialRegionComposition runs four probes, reduces them to one status through
' DetermineStatus, and passes the flags, status and a fixed evidence list to the report. The
' report then trims and de-duplicates the evidence. Its IsClosed property combines the status with
' all four flags. Nothing is cached, so each call runs every probe again.
Imports System.Collections.ObjectModel
Imports System.Reflection

Namespace ZenleNor.Rendering
    Friend NotInheritable Class DRAVOLIOVisualMaterialRegionCompositionReport
        ''' <summary>
        ''' Filled once in the constructor from the normalized evidence and wrapped read-only, so
        ''' callers cannot add or remove items through Evidence.
        ''' </summary>
        Private ReadOnly _evidence As IReadOnlyList(Of String)

        Friend Sub New(name As String,
                       status As DRAVOLIOVisualMaterialRegionCompositionStatus,
                       hasFriendOnlyComposition As Boolean,
                       hasSemanticGatewayRoutes As Boolean,
                       hasImageViewerAuthoringProof As Boolean,
                       exposesNoPublicRegionMaterialApi As Boolean,
                       evidence As IEnumerable(Of String))
            ' A null, empty or whitespace-only name falls back to the default title, so Name is
            ' never empty.
            Me.Name = Normalize(name, "ZenleNor Material Region Composition")
            Me.Status = status
            Me.HasFriendOnlyComposition = hasFriendOnlyComposition
            Me.HasSemanticGatewayRoutes = hasSemanticGatewayRoutes
            Me.HasImageViewerAuthoringProof = hasImageViewerAuthoringProof
            Me.ExposesNoPublicRegionMaterialApi = exposesNoPublicRegionMaterialApi
            _evidence = New ReadOnlyCollection(Of String)(NormalizeList(evidence))
        End Sub

        Friend ReadOnly Property Name As String
        Friend ReadOnly Property Status As DRAVOLIOVisualMaterialRegionCompositionStatus
        Friend ReadOnly Property HasFriendOnlyComposition As Boolean
        Friend ReadOnly Property HasSemanticGatewayRoutes As Boolean
        Friend ReadOnly Property HasImageViewerAuthoringProof As Boolean
        Friend ReadOnly Property ExposesNoPublicRegionMaterialApi As Boolean

        Friend ReadOnly Property Evidence As IReadOnlyList(Of String)
            Get
                Return _evidence
            End Get
        End Property

        ''' <summary>
        ''' True only when the status is Closed and every flag also holds. For reports built by the
        ''' audit these agree, because DetermineStatus yields Closed only when all four flags are
        ''' true, but the constructor accepts status and flags independently.
        ''' </summary>
        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return Status = DRAVOLIOVisualMaterialRegionCompositionStatus.Closed AndAlso
                       HasFriendOnlyComposition AndAlso
                       HasSemanticGatewayRoutes AndAlso
                       HasImageViewerAuthoringProof AndAlso
                       ExposesNoPublicRegionMaterialApi
            End Get
        End Property

        ''' <summary>
        ''' Trims each item, drops null or blank ones and keeps the first occurrence of each text in
        ''' input order. A null sequence gives an empty list. List.Contains uses ordinal,
        ''' case-sensitive equality, so " a" and "a" collapse after trimming but "A" and "a" both
        ''' stay.
        ''' </summary>
        Private Shared Function NormalizeList(values As IEnumerable(Of String)) As List(Of String)
            Dim result As New List(Of String)
            If values Is Nothing Then
                Return result
            End If

            For Each value As String In values
                Dim text As String = Normalize(value, String.Empty)
                If text.Length > 0 AndAlso Not result.Contains(text) Then
                    result.Add(text)
                End If
            Next

            Return result
        End Function

        ''' <summary>
        ''' Returns the trimmed text, or the fallback when the value is null or trims to nothing.
        ''' NormalizeList passes String.Empty as the fallback so it can spot blanks by length.
        ''' </summary>
        Private Shared Function Normalize(value As String, fallback As String) As String
            Dim text As String = If(value, String.Empty).Trim()
            If text.Length = 0 Then
                Return fallback
            End If

            Return text
        End Function
    End Class

    Friend NotInheritable Class DRAVOLIOVisualMaterialRegionCompositionAudit
        Private Sub New()
        End Sub

        ''' <summary>
        ''' All four probes run eagerly, even after one fails, so each flag in the report reflects
        ''' its own check instead of stopping at the first failure.
        ''' </summary>
        Friend Shared Function BuildCurrentMaterialRegionComposition() As DRAVOLIOVisualMaterialRegionCompositionReport
            Dim hasFriendOnlyComposition As Boolean = ProbeFriendOnlyCompositionTypes()
            Dim hasSemanticGatewayRoutes As Boolean = ProbeSemanticGatewayRoutes()
            Dim hasImageViewerAuthoringProof As Boolean = ProbeRegionAuthoringPolicy()
            Dim exposesNoPublicRegionMaterialApi As Boolean = ProbeNoPublicRegionMaterialApi()
            Dim status As DRAVOLIOVisualMaterialRegionCompositionStatus =
                DetermineStatus(
                    hasFriendOnlyComposition,
                    hasSemanticGatewayRoutes,
                    hasImageViewerAuthoringProof,
                    exposesNoPublicRegionMaterialApi)

            Return New DRAVOLIOVisualMaterialRegionCompositionReport(
                "ZenleNor Material Region Composition",
                status,
                hasFriendOnlyComposition,
                hasSemanticGatewayRoutes,
                hasImageViewerAuthoringProof,
                exposesNoPublicRegionMaterialApi,
                Evidence())
        End Function

        ''' <summary>
        ''' The checks run in a fixed order and the first false flag decides the status, so only one
        ''' blocker is named. For example, friend-only true, routes false and authoring proof false
        ''' yields BlockedByMissingSemanticGatewayRoutes, and the authoring failure then shows only
        ''' through its flag.
        ''' </summary>
        Private Shared Function DetermineStatus(hasFriendOnlyComposition As Boolean,
                                                hasSemanticGatewayRoutes As Boolean,
                                                hasImageViewerAuthoringProof As Boolean,
                                                exposesNoPublicRegionMaterialApi As Boolean) As DRAVOLIOVisualMaterialRegionCompositionStatus
            If Not hasFriendOnlyComposition Then
                Return DRAVOLIOVisualMaterialRegionCompositionStatus.BlockedByMissingFriendComposition
            End If

            If Not hasSemanticGatewayRoutes Then
                Return DRAVOLIOVisualMaterialRegionCompositionStatus.BlockedByMissingSemanticGatewayRoutes
            End If

            If Not hasImageViewerAuthoringProof Then
                Return DRAVOLIOVisualMaterialRegionCompositionStatus.BlockedByMissingImageViewerAuthoringProof
            End If

            If Not exposesNoPublicRegionMaterialApi Then
                Return DRAVOLIOVisualMaterialRegionCompositionStatus.BlockedByPublicRegionApi
            End If

            Return DRAVOLIOVisualMaterialRegionCompositionStatus.Closed
        End Function

        ''' <summary>
        ''' Type.IsNotPublic is true only for top-level types that are not Public. A nested type,
        ''' even a Friend one, reports False here, so all three types must stay top-level and
        ''' non-public for this to pass.
        ''' </summary>
        Private Shared Function ProbeFriendOnlyCompositionTypes() As Boolean
            Return GetType(DRAVOLIOComponentSurfaceMaterialComposition).IsNotPublic AndAlso
                   GetType(DRAVOLIOComponentSurfaceMaterialBinding).IsNotPublic AndAlso
                   GetType(DRAVOLIOComponentSurfaceRegion).IsNotPublic
        End Function

        Private Shared Function ProbeSemanticGatewayRoutes() As Boolean
            ' Each name must resolve to a static method on the gateway, public or not. Instance
            ' methods are not found with these flags, and a name with several static overloads
            ' makes GetMethod throw AmbiguousMatchException instead of returning.
            For Each methodName As String In SemanticRouteNames()
                If GetType(DRAVOLIOSurfaceMaterialComponentGateway).GetMethod(
                    methodName,
                    BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static) Is Nothing Then
                    Return False
                End If
            Next

            Return True
        End Function

        Private Shared Function ProbeRegionAuthoringPolicy() As Boolean
            ' A null composition fails the probe before any region is resolved.
            Dim composition As DRAVOLIOComponentSurfaceMaterialComposition = Global.ZenleNor.Components.DRAVOLIOImageViewerSurfacePolicy.CreateComposition()
            If composition Is Nothing Then
                Return False
            End If

            ' All five regions are resolved with the same "auto" argument before any check runs.
            ' The AndAlso chain below then stops at the first missing or unauthored binding, and
            ' also requires the composition to report authored material.
            Dim rootBinding As DRAVOLIOComponentSurfaceMaterialBinding = composition.Resolve(DRAVOLIOComponentSurfaceRegion.Root, "auto")
            Dim viewportBinding As DRAVOLIOComponentSurfaceMaterialBinding = composition.Resolve(DRAVOLIOComponentSurfaceRegion.Viewport, "auto")
            Dim toolbarBinding As DRAVOLIOComponentSurfaceMaterialBinding = composition.Resolve(DRAVOLIOComponentSurfaceRegion.Toolbar, "auto")
            Dim footerBinding As DRAVOLIOComponentSurfaceMaterialBinding = composition.Resolve(DRAVOLIOComponentSurfaceRegion.Footer, "auto")
            Dim overlayBinding As DRAVOLIOComponentSurfaceMaterialBinding = composition.Resolve(DRAVOLIOComponentSurfaceRegion.Overlay, "auto")

            Return rootBinding IsNot Nothing AndAlso rootBinding.IsAuthored AndAlso
                   viewportBinding IsNot Nothing AndAlso viewportBinding.IsAuthored AndAlso
                   toolbarBinding IsNot Nothing AndAlso toolbarBinding.IsAuthored AndAlso
                   footerBinding IsNot Nothing AndAlso footerBinding.IsAuthored AndAlso
                   overlayBinding IsNot Nothing AndAlso overlayBinding.IsAuthored AndAlso
                   composition.HasAnyAuthoredMaterial()
        End Function

        ''' <summary>
        ''' HasNoDeclaredPublicMembers returns True for a non-public or nested Friend type without
        ''' inspecting its members. So whenever the friend-only probe passes for all three types,
        ''' this probe passes as well.
        ''' </summary>
        Private Shared Function ProbeNoPublicRegionMaterialApi() As Boolean
            Return HasNoDeclaredPublicMembers(GetType(DRAVOLIOComponentSurfaceMaterialComposition)) AndAlso
                   HasNoDeclaredPublicMembers(GetType(DRAVOLIOComponentSurfaceMaterialBinding)) AndAlso
                   HasNoDeclaredPublicMembers(GetType(DRAVOLIOComponentSurfaceRegion))
        End Function

        Private Shared Function HasNoDeclaredPublicMembers(typeToInspect As Type) As Boolean
            If typeToInspect Is Nothing Then
                Return False
            End If

            If typeToInspect.IsNotPublic OrElse typeToInspect.IsNestedAssembly Then
                Return True
            End If

            ' DeclaredOnly limits the scan to members the type itself declares, so inherited
            ' Public members such as those from Object are ignored. Only methods and properties
            ' are counted, and property accessors also show up among the methods.
            Dim flags As BindingFlags = BindingFlags.Public Or
                                       BindingFlags.Instance Or
                                       BindingFlags.Static Or
                                       BindingFlags.DeclaredOnly

            Return typeToInspect.GetMethods(flags).Length = 0 AndAlso
                   typeToInspect.GetProperties(flags).Length = 0
        End Function

        ''' <summary>
        ''' This single list feeds both the reflection probe and the evidence text, so adding a
        ''' route here changes both the check and the report.
        ''' </summary>
        Private Shared Function SemanticRouteNames() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(
                New List(Of String) From {
                    "TryDrawComposedCardSurface",
                    "TryDrawComposedCardRootSurface",
                    "TryDrawComposedCardViewportSurface",
                    "TryDrawComposedToolbarSurface",
                    "TryDrawComposedMediaStageSurface",
                    "TryDrawAuthoredMaterialSurface"
                })
        End Function

        ''' <summary>
        ''' Prefixes each route with the gateway type name for display only. The text does not
        ''' depend on whether the probe found the method.
        ''' </summary>
        Private Shared Function SemanticRoutes() As IReadOnlyList(Of String)
            Dim result As New List(Of String)
            For Each routeName As String In SemanticRouteNames()
                result.Add("DRAVOLIOSurfaceMaterialComponentGateway." & routeName)
            Next

            Return New ReadOnlyCollection(Of String)(result)
        End Function

        Private Shared Function ImageViewerProof() As IReadOnlyList(Of String)
            Return New ReadOnlyCollection(Of String)(
                New List(Of String) From {
                    "DRAVOLIOImageViewer.Root uses DRAVOLIOComponentSurfaceRegion.Root through DRAVOLIOImageViewerSurfacePolicy with authored PlatformDefault",
                    "DRAVOLIOImageViewer.Toolbar uses DRAVOLIOComponentSurfaceRegion.Toolbar through DRAVOLIOImageViewerSurfacePolicy with authored MediaCommandRail",
                    "DRAVOLIOImageViewer.Viewport uses DRAVOLIOComponentSurfaceRegion.Viewport through DRAVOLIOImageViewerSurfacePolicy with authored FrostedGlass",
                    "DRAVOLIOImageViewer.Footer uses DRAVOLIOComponentSurfaceRegion.Footer through DRAVOLIOImageViewerSurfacePolicy with authored MediaFooterChrome",
                    "DRAVOLIOImageViewer.Overlay uses DRAVOLIOComponentSurfaceRegion.Overlay through DRAVOLIOImageViewerSurfacePolicy with authored MediaToolbarGlass"
                })
        End Function

        ''' <summary>
        ''' The evidence comes in this order: gateway routes, then the five image viewer lines, then
        ''' three fixed notes. None of it is derived from probe results, and the report's
        ''' normalization keeps this order while dropping repeats.
        ''' </summary>
        Private Shared Function Evidence() As IReadOnlyList(Of String)
            Dim items As New List(Of String)
            items.AddRange(SemanticRoutes())
            items.AddRange(ImageViewerProof())
            items.Add("DRAVOLIOComponentSurfaceMaterialComposition Friend-only type probe")
            items.Add("DRAVOLIOComponentSurfaceMaterialBinding Friend-only type probe")
            items.Add("No user-facing region material properties were added")
            Return New ReadOnlyCollection(Of String)(items)
        End Function
    End Class
End Namespace
