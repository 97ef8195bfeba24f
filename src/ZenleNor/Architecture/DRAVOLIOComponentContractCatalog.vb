' Exposes registered component descriptors as flat, read-only records for inspection. Every read
' of the catalog's Entries rebuilds the whole array from the component registry and skips Nothing
' descriptors. Its Find and Contains helpers make linear first-match scans over that fresh array.
' Each catalog entry copies the descriptor's roles and works out its Has...Contract flags by
' querying the per-role contract registries when it is built, so the flags show registry state at
' that moment. The snapshot copies the same roles without any registry checks and adds a
' ControlKind fallback.
Option Strict On
Option Explicit On

Imports ZenleNor.Values.CommonEnums

Namespace ZenleNor.Architecture

    ''' <summary>
    ''' The False argument makes use of this class a compiler warning rather than an error.
    ''' </summary>
    <Obsolete("Use DRAVOLIOArchitectureQuery for new inspection code, or DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(...) for runtime consumption.", False)>
    Friend NotInheritable Class DRAVOLIOComponentContractCatalog

        Private Sub New()
        End Sub

        Friend Shared ReadOnly Property Entries As IReadOnlyList(Of DRAVOLIOComponentContractCatalogEntry)
            Get
                ' Each read walks the registry, queries the contract registries once per
                ' descriptor, and allocates a new array. A caller that searches repeatedly should
                ' keep the result instead of reading the property again.
                Return DRAVOLIOComponentRegistry.Components.
                    Where(Function(d) d IsNot Nothing).
                    Select(Function(d) DRAVOLIOComponentContractCatalogEntry.FromDescriptor(d)).
                    ToArray()
            End Get
        End Property

        Friend Shared Function FindByType(componentType As Type) As DRAVOLIOComponentContractCatalogEntry
            If componentType Is Nothing Then Return Nothing
            ' Matches on Type reference identity, so a base or derived type does not match. When
            ' two descriptors share a type, the first in registry order wins. A Nothing argument
            ' returns Nothing without reading Entries.
            Return Entries.FirstOrDefault(Function(e) e.ComponentType Is componentType)
        End Function

        Friend Shared Function FindByControlKind(kind As ControlKind) As DRAVOLIOComponentContractCatalogEntry
            ' Entries whose ControlKind has no value never match. When several share a kind, the
            ' first in registry order is returned.
            Return Entries.FirstOrDefault(
                Function(e) e.ControlKind.HasValue AndAlso e.ControlKind.Value = kind)
        End Function

        Friend Shared Function ContainsType(componentType As Type) As Boolean
            Return FindByType(componentType) IsNot Nothing
        End Function

        Friend Shared Function ContainsControlKind(kind As ControlKind) As Boolean
            Return FindByControlKind(kind) IsNot Nothing
        End Function

    End Class

    <Obsolete("Use DRAVOLIOArchitectureQuery for new inspection code, or DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(...) for runtime consumption.", False)>
    Friend NotInheritable Class DRAVOLIOComponentContractCatalogEntry

        ''' <summary>
        ''' Each field is assigned only in the constructor, so an entry never changes after it is
        ''' built.
        ''' </summary>
        Private _ComponentType As Type
        Private _ComponentName As String
        Private _Category As DRAVOLIOComponentCategory
        Private _ControlKind As ControlKind?
        Private _SurfaceFamily As SurfaceFamily
        Private _MaterialRole As DRAVOLIOMaterialRole
        Private _InteractionRole As MelneZaRole
        Private _ShadowRole As DRAVOLIOShadowRole
        Private _RadiusRole As DRAVOLIORadiusRole
        Private _TypographyRole As DRAVOLIOTypographyRole
        Private _ThemeSurfaceRole As ZenleNorSurfaceRole
        Private _ThemeColorRole As ZenleNorColorRole
        Private _ThemeStateRole As ZenleNorStateRole
        Private _OverlayRole As DRAVOLIOOverlayRole
        Private _InputRole As DRAVOLIOInputRole
        Private _FocusRole As DRAVOLIOFocusRole
        Private _HasMaterialContract As Boolean
        Private _HasInteractionContract As Boolean
        Private _HasShadowContract As Boolean
        Private _HasRadiusContract As Boolean
        Private _HasTypographyContract As Boolean

        Private _FloatRole As DRAVOLIOFloatRole

        Friend ReadOnly Property ComponentType As Type
            Get
                Return _ComponentType
            End Get
        End Property

        Friend ReadOnly Property ComponentName As String
            Get
                Return _ComponentName
            End Get
        End Property

        Friend ReadOnly Property Category As DRAVOLIOComponentCategory
            Get
                Return _Category
            End Get
        End Property

        Friend ReadOnly Property ControlKind As ControlKind?
            Get
                Return _ControlKind
            End Get
        End Property

        Friend ReadOnly Property SurfaceFamily As SurfaceFamily
            Get
                Return _SurfaceFamily
            End Get
        End Property

        Friend ReadOnly Property MaterialRole As DRAVOLIOMaterialRole
            Get
                Return _MaterialRole
            End Get
        End Property

        Friend ReadOnly Property InteractionRole As MelneZaRole
            Get
                Return _InteractionRole
            End Get
        End Property

        Friend ReadOnly Property ShadowRole As DRAVOLIOShadowRole
            Get
                Return _ShadowRole
            End Get
        End Property

        Friend ReadOnly Property RadiusRole As DRAVOLIORadiusRole
            Get
                Return _RadiusRole
            End Get
        End Property

        Friend ReadOnly Property TypographyRole As DRAVOLIOTypographyRole
            Get
                Return _TypographyRole
            End Get
        End Property

        Friend ReadOnly Property ThemeSurfaceRole As ZenleNorSurfaceRole
            Get
                Return _ThemeSurfaceRole
            End Get
        End Property

        Friend ReadOnly Property ThemeColorRole As ZenleNorColorRole
            Get
                Return _ThemeColorRole
            End Get
        End Property

        Friend ReadOnly Property ThemeStateRole As ZenleNorStateRole
            Get
                Return _ThemeStateRole
            End Get
        End Property

        Friend ReadOnly Property OverlayRole As DRAVOLIOOverlayRole
            Get
                Return _OverlayRole
            End Get
        End Property

        Friend ReadOnly Property InputRole As DRAVOLIOInputRole
            Get
                Return _InputRole
            End Get
        End Property

        Friend ReadOnly Property FocusRole As DRAVOLIOFocusRole
            Get
                Return _FocusRole
            End Get
        End Property

        Friend ReadOnly Property HasMaterialContract As Boolean
            Get
                Return _HasMaterialContract
            End Get
        End Property

        Friend ReadOnly Property HasInteractionContract As Boolean
            Get
                Return _HasInteractionContract
            End Get
        End Property

        Friend ReadOnly Property HasShadowContract As Boolean
            Get
                Return _HasShadowContract
            End Get
        End Property

        Friend ReadOnly Property HasRadiusContract As Boolean
            Get
                Return _HasRadiusContract
            End Get
        End Property

        Friend ReadOnly Property HasTypographyContract As Boolean
            Get
                Return _HasTypographyContract
            End Get
        End Property

        Friend ReadOnly Property FloatRole As DRAVOLIOFloatRole
            Get
                Return _FloatRole
            End Get
        End Property

        ''' <summary>
        ''' Private and reached only through FromDescriptor, which has already rejected a Nothing
        ''' descriptor.
        ''' </summary>
        Private Sub New(d As DRAVOLIOComponentDescriptor)
            _ComponentType = d.ComponentType
            ' A descriptor without a type gets the name "<null>", while ComponentType itself stays
            ' Nothing.
            _ComponentName = If(d.ComponentType Is Nothing, "<null>", d.ComponentType.FullName)
            _Category = d.Category
            _ControlKind = d.ControlKind
            _SurfaceFamily = d.SurfaceFamily
            _MaterialRole = d.MaterialRole
            _InteractionRole = d.InteractionRole
            _ShadowRole = d.ShadowRole
            _RadiusRole = d.RadiusRole
            _TypographyRole = d.TypographyRole
            _ThemeSurfaceRole = d.ThemeSurfaceRole
            _ThemeColorRole = d.ThemeColorRole
            _ThemeStateRole = d.ThemeStateRole
            _FloatRole = d.FloatRole
            _OverlayRole = d.OverlayRole
            _InputRole = d.InputRole
            _FocusRole = d.FocusRole

            ' True only when the role is not None and the registry supports it, so a None role
            ' always gives False.
            _HasMaterialContract =
                d.MaterialRole <> DRAVOLIOMaterialRole.None AndAlso
                DRAVOLIOMaterialContractRegistry.IsSupported(d.MaterialRole)

            ' Short-circuits to True for a Passive role or a None surface. For example, Passive
            ' with an unsupported surface still gives True. The registry is asked about the
            ' surface only when neither shortcut applies.
            _HasInteractionContract =
                d.InteractionRole = MelneZaRole.Passive OrElse
                d.SurfaceFamily = SurfaceFamily.None OrElse
                MelneZaContractRegistry.IsSupported(d.SurfaceFamily)

            ' A None shadow role counts as True. Any other role is checked against the registry
            ' together with the surface family.
            _HasShadowContract =
                d.ShadowRole = DRAVOLIOShadowRole.None OrElse
                DRAVOLIOShadowContractRegistry.IsSupported(d.ShadowRole, d.SurfaceFamily)

            ' Any radius role other than None gives True without a registry call. Only a None role
            ' falls through to the surface-family check.
            _HasRadiusContract =
                d.RadiusRole <> DRAVOLIORadiusRole.None OrElse
                DRAVOLIORadiusContractRegistry.IsSupported(d.SurfaceFamily)

            ' The registry decides for every typography role, including None, with no shortcut.
            _HasTypographyContract =
                DRAVOLIOTypographyContractRegistry.IsSupported(d.TypographyRole)
        End Sub

        Friend Shared Function FromDescriptor(d As DRAVOLIOComponentDescriptor) As DRAVOLIOComponentContractCatalogEntry
            ' This is the only way to build an entry, and it rejects a Nothing descriptor before
            ' the private constructor runs.
            If d Is Nothing Then Throw New ArgumentNullException(NameOf(d))
            Return New DRAVOLIOComponentContractCatalogEntry(d)
        End Function

    End Class

    ''' <summary>
    ''' Copies the same descriptor roles as the catalog entry, but has a Friend constructor, no
    ''' display name and no registry-derived flags, so building one never consults the contract
    ''' registries.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentContractSnapshot

        Private _ComponentType As Type
        Private _Category As DRAVOLIOComponentCategory
        Private _ControlKind As ControlKind?
        Private _SurfaceFamily As SurfaceFamily
        Private _MaterialRole As DRAVOLIOMaterialRole
        Private _InteractionRole As MelneZaRole
        Private _ShadowRole As DRAVOLIOShadowRole
        Private _RadiusRole As DRAVOLIORadiusRole
        Private _TypographyRole As DRAVOLIOTypographyRole
        Private _ThemeSurfaceRole As ZenleNorSurfaceRole
        Private _ThemeColorRole As ZenleNorColorRole
        Private _ThemeStateRole As ZenleNorStateRole
        Private _OverlayRole As DRAVOLIOOverlayRole
        Private _InputRole As DRAVOLIOInputRole
        Private _FocusRole As DRAVOLIOFocusRole
        Private _FloatRole As DRAVOLIOFloatRole

        Friend Sub New(descriptor As DRAVOLIOComponentDescriptor)

            ' Rejects Nothing up front. After that, each role is copied once and never written
            ' again.
            If descriptor Is Nothing Then Throw New ArgumentNullException(NameOf(descriptor))

            _ComponentType = descriptor.ComponentType
            _Category = descriptor.Category
            _ControlKind = descriptor.ControlKind
            _SurfaceFamily = descriptor.SurfaceFamily
            _MaterialRole = descriptor.MaterialRole
            _InteractionRole = descriptor.InteractionRole
            _ShadowRole = descriptor.ShadowRole
            _RadiusRole = descriptor.RadiusRole
            _TypographyRole = descriptor.TypographyRole
            _ThemeSurfaceRole = descriptor.ThemeSurfaceRole
            _ThemeColorRole = descriptor.ThemeColorRole
            _ThemeStateRole = descriptor.ThemeStateRole
            _FloatRole = descriptor.FloatRole
            _OverlayRole = descriptor.OverlayRole
            _InputRole = descriptor.InputRole
            _FocusRole = descriptor.FocusRole
        End Sub

        Friend ReadOnly Property ComponentType As Type
            Get
                Return _ComponentType
            End Get
        End Property

        Friend ReadOnly Property Category As DRAVOLIOComponentCategory
            Get
                Return _Category
            End Get
        End Property

        Friend ReadOnly Property ControlKind As ControlKind?
            Get
                Return _ControlKind
            End Get
        End Property

        Friend ReadOnly Property SurfaceFamily As SurfaceFamily
            Get
                Return _SurfaceFamily
            End Get
        End Property

        Friend ReadOnly Property MaterialRole As DRAVOLIOMaterialRole
            Get
                Return _MaterialRole
            End Get
        End Property

        Friend ReadOnly Property InteractionRole As MelneZaRole
            Get
                Return _InteractionRole
            End Get
        End Property

        Friend ReadOnly Property ShadowRole As DRAVOLIOShadowRole
            Get
                Return _ShadowRole
            End Get
        End Property

        Friend ReadOnly Property RadiusRole As DRAVOLIORadiusRole
            Get
                Return _RadiusRole
            End Get
        End Property

        Friend ReadOnly Property TypographyRole As DRAVOLIOTypographyRole
            Get
                Return _TypographyRole
            End Get
        End Property

        Friend ReadOnly Property ThemeSurfaceRole As ZenleNorSurfaceRole
            Get
                Return _ThemeSurfaceRole
            End Get
        End Property

        Friend ReadOnly Property ThemeColorRole As ZenleNorColorRole
            Get
                Return _ThemeColorRole
            End Get
        End Property

        Friend ReadOnly Property ThemeStateRole As ZenleNorStateRole
            Get
                Return _ThemeStateRole
            End Get
        End Property

        Friend ReadOnly Property OverlayRole As DRAVOLIOOverlayRole
            Get
                Return _OverlayRole
            End Get
        End Property

        Friend ReadOnly Property InputRole As DRAVOLIOInputRole
            Get
                Return _InputRole
            End Get
        End Property

        Friend ReadOnly Property FocusRole As DRAVOLIOFocusRole
            Get
                Return _FocusRole
            End Get
        End Property

        Friend ReadOnly Property FloatRole As DRAVOLIOFloatRole
            Get
                Return _FloatRole
            End Get
        End Property

        ''' <summary>
        ''' Separates a descriptor that declares no ControlKind from one that declares Generic,
        ''' which ResolvedControlKind cannot show.
        ''' </summary>
        Friend ReadOnly Property HasControlKind As Boolean
            Get
                Return ControlKind.HasValue
            End Get
        End Property

        Friend ReadOnly Property ResolvedControlKind As ControlKind
            Get
                ' A missing kind falls back to Generic, so a descriptor without one resolves to
                ' the same value as one that declares Generic. The enum is fully qualified because
                ' the ControlKind property shadows the type name inside this class.
                Return If(ControlKind.HasValue, ControlKind.Value, Global.ZenleNor.Values.CommonEnums.ControlKind.Generic)
            End Get
        End Property

    End Class

End Namespace
