Namespace ZenleNor.Architecture
''' <summary>
''' Role values are copied from the descriptor once, in the constructor, while Source keeps the
''' descriptor itself. The render profile, capabilities and interaction states are also resolved
''' once here and are not recomputed.
''' </summary>
Friend NotInheritable Class DRAVOLIOResolvedComponentContract
    ''' <summary>
    ''' The descriptor reference is kept as given. The role fields below are read from it only in
    ''' the constructor, so Source and those fields can disagree if the descriptor's values change
    ''' after construction.
    ''' </summary>
    Private _Source As DRAVOLIOComponentDescriptor
    Private _ComponentType As Type
    Private _Category As DRAVOLIOComponentCategory
    ''' <summary>
    ''' Nullable so that an unset kind stays distinguishable from Generic. Nothing here means the
    ''' descriptor supplied no kind, and ResolvedControlKind turns it into Generic only on read.
    ''' </summary>
    Private _ControlKind As Values.CommonEnums.ControlKind?
    Private _SurfaceFamily As Values.CommonEnums.SurfaceFamily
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
    ''' <summary>
    ''' These three are the resolver results. Of them, only the render profile is checked for
    ''' Nothing before use. Supports, HasState and ToString call into the capability and state sets
    ''' directly.
    ''' </summary>
    Private _RenderProfile As DRAVOLIORenderProfile
    Private _Capabilities As DRAVOLIOCapabilitySet
    Private _InteractionStates As MelneZaStateSet
    Private _FloatRole As DRAVOLIOFloatRole

    ''' <summary>
    ''' Throws ArgumentNullException for a null source, so Source is set on every constructed
    ''' contract.
    ''' </summary>
    Friend Sub New(source As DRAVOLIOComponentDescriptor)
        ' The check comes before any read of source, so a null argument surfaces as
        ' ArgumentNullException naming the parameter rather than as a failure on
        ' source.ComponentType.
        If source Is Nothing Then
            Throw New ArgumentNullException(NameOf(source))
        End If

        _Source = source
        ' Copied without a check, so it can be Nothing here. AssertConsumable reports that case.
        _ComponentType = source.ComponentType
        _Category = source.Category
        _ControlKind = source.ControlKind
        _SurfaceFamily = source.SurfaceFamily
        _MaterialRole = source.MaterialRole
        _InteractionRole = source.InteractionRole
        _ShadowRole = source.ShadowRole
        _RadiusRole = source.RadiusRole
        _TypographyRole = source.TypographyRole
        _ThemeSurfaceRole = source.ThemeSurfaceRole
        _ThemeColorRole = source.ThemeColorRole
        _ThemeStateRole = source.ThemeStateRole
        _OverlayRole = source.OverlayRole
        _InputRole = source.InputRole
        _FocusRole = source.FocusRole
        _FloatRole = source.FloatRole

        ' The resolvers receive the descriptor itself, not the copied fields. RenderProfile may
        ' come back Nothing, and HasLayer, AssertConsumable and ToString each handle that case.
        _RenderProfile = DRAVOLIORenderProfileResolver.Resolve(source)
        ' Supports, HasState and ToString use the results of these two resolvers with no Nothing
        ' guard. A consumer of the contract therefore depends on both returning a set.
        _Capabilities = DRAVOLIOCapabilityResolver.Resolve(source)
        _InteractionStates = MelneZaStateResolver.Resolve(source)
    End Sub

    Friend ReadOnly Property Source As DRAVOLIOComponentDescriptor
        Get
            Return _Source
        End Get
    End Property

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

    Friend ReadOnly Property ControlKind As Values.CommonEnums.ControlKind?
        Get
            Return _ControlKind
        End Get
    End Property

    Friend ReadOnly Property SurfaceFamily As Values.CommonEnums.SurfaceFamily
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

    Friend ReadOnly Property RenderProfile As DRAVOLIORenderProfile
        Get
            Return _RenderProfile
        End Get
    End Property

    Friend ReadOnly Property Capabilities As DRAVOLIOCapabilitySet
        Get
            Return _Capabilities
        End Get
    End Property

    Friend ReadOnly Property InteractionStates As MelneZaStateSet
        Get
            Return _InteractionStates
        End Get
    End Property

    Friend ReadOnly Property FloatRole As DRAVOLIOFloatRole
        Get
            Return _FloatRole
        End Get
    End Property

    Friend ReadOnly Property HasControlKind As Boolean
        Get
            ' Reads the stored nullable rather than ResolvedControlKind, because that property has
            ' already replaced Nothing with Generic and would make this check always True.
            Return ControlKind.HasValue
        End Get
    End Property

    ''' <summary>
    ''' An unset ControlKind falls back to Generic, so this value cannot tell an unset kind from
    ''' Generic. HasControlKind makes that distinction.
    ''' </summary>
    Friend ReadOnly Property ResolvedControlKind As Values.CommonEnums.ControlKind
        Get
            Return If(ControlKind, Values.CommonEnums.ControlKind.Generic)
        End Get
    End Property

    ''' <summary>
    ''' Always equal to ResolvedControlKind.
    ''' </summary>
    Friend ReadOnly Property EffectiveControlKind As Values.CommonEnums.ControlKind
        Get
            Return ResolvedControlKind
        End Get
    End Property

    Friend ReadOnly Property IsControl As Boolean
        Get
            ' Depends on Category alone. A component whose descriptor sets a ControlKind but has
            ' another category still yields False, and HasControlKind can be True at the same
            ' time.
            Return Category = DRAVOLIOComponentCategory.Control
        End Get
    End Property

    Friend ReadOnly Property IsOverlayContent As Boolean
        Get
            Return Category = DRAVOLIOComponentCategory.OverlayContent
        End Get
    End Property

    ''' <summary>
    ''' Decided by ThemeStateRole alone, not by InputRole or the capability set.
    ''' </summary>
    Friend ReadOnly Property IsInteractive As Boolean
        Get
            ' For example, a component with InputRole PointerAndKeyboard and FocusRole Focusable
            ' but ThemeStateRole None reports False. Four state roles count; every other state
            ' role, None included, gives False.
            Return ThemeStateRole = ZenleNorStateRole.Interactive OrElse
               ThemeStateRole = ZenleNorStateRole.Editable OrElse
               ThemeStateRole = ZenleNorStateRole.Selectable OrElse
               ThemeStateRole = ZenleNorStateRole.Navigation
        End Get
    End Property

    Friend ReadOnly Property UsesSurfaceRadius As Boolean
        Get
            ' True only for the SurfaceFamily radius role. Whenever this is True,
            ' RequiresRadiusConsumption is also True, so a consumer that treats surface-family
            ' radius specially should test this first.
            Return RadiusRole = DRAVOLIORadiusRole.SurfaceFamily
        End Get
    End Property

    ''' <summary>
    ''' Uses the same condition as RequiresShadowConsumption.
    ''' </summary>
    Friend ReadOnly Property UsesShadow As Boolean
        Get
            Return ShadowRole <> DRAVOLIOShadowRole.None
        End Get
    End Property

    ''' <summary>
    ''' KeyboardOnly counts here, although the capability resolver adds no KeyboardInput bit for
    ''' that role.
    ''' </summary>
    Friend ReadOnly Property RequiresKeyboard As Boolean
        Get
            ' Narrower than RequiresInputConsumption. Any input role outside these four, other
            ' than None and Passive, makes RequiresInputConsumption True while this stays False.
            Return InputRole = DRAVOLIOInputRole.KeyboardOnly OrElse
               InputRole = DRAVOLIOInputRole.PointerAndKeyboard OrElse
               InputRole = DRAVOLIOInputRole.TextInput OrElse
               InputRole = DRAVOLIOInputRole.IMETextInput
        End Get
    End Property

    Friend ReadOnly Property RequiresMaterialConsumption As Boolean
        Get
            ' Only the None material role opts out. Every other material role, whatever its value,
            ' counts as needing material consumption.
            Return MaterialRole <> DRAVOLIOMaterialRole.None
        End Get
    End Property

    ''' <summary>
    ''' True for every radius role except None, SurfaceFamily included.
    ''' </summary>
    Friend ReadOnly Property RequiresRadiusConsumption As Boolean
        Get
            Return Not (RadiusRole = DRAVOLIORadiusRole.None)
        End Get
    End Property

    Friend ReadOnly Property RequiresShadowConsumption As Boolean
        Get
            Return ShadowRole <> DRAVOLIOShadowRole.None
        End Get
    End Property

    Friend ReadOnly Property RequiresThemeConsumption As Boolean
        Get
            ' True when any one of the three theme roles is set. For example, ThemeSurfaceRole
            ' None, ThemeColorRole None and ThemeStateRole Interactive still give True; all three
            ' must be None for False.
            Return ThemeSurfaceRole <> ZenleNorSurfaceRole.None OrElse
               ThemeColorRole <> ZenleNorColorRole.None OrElse
               ThemeStateRole <> ZenleNorStateRole.None
        End Get
    End Property

    Friend ReadOnly Property RequiresFocusConsumption As Boolean
        Get
            ' Three focus roles count. Any other FocusRole value gives False, so a new focus role
            ' added to the enumeration stays non-consuming until it is listed here.
            Return FocusRole = DRAVOLIOFocusRole.Focusable OrElse
               FocusRole = DRAVOLIOFocusRole.FocusScope OrElse
               FocusRole = DRAVOLIOFocusRole.ModalFocusScope
        End Get
    End Property

    ''' <summary>
    ''' None and Passive both mean the component consumes no input.
    ''' </summary>
    Friend ReadOnly Property RequiresInputConsumption As Boolean
        Get
            ' Worked cases: None gives False, Passive gives False, and TextInput gives True
            ' because it differs from both.
            Return InputRole <> DRAVOLIOInputRole.None AndAlso InputRole <> DRAVOLIOInputRole.Passive
        End Get
    End Property

    ''' <summary>
    ''' Returns False instead of throwing when no render profile was resolved.
    ''' </summary>
    Friend Function HasLayer(layer As DRAVOLIORenderLayer) As Boolean
        ' The Nothing test short-circuits before the profile is touched. A missing profile
        ' therefore reads as "no layers" rather than as an error, unlike AssertConsumable, which
        ' throws for the same state.
        Return If(RenderProfile Is Nothing, False, RenderProfile.HasLayer(layer))
    End Function

    Friend Function Supports(capability As DRAVOLIOCapability) As Boolean
        ' Delegates to the capability set resolved in the constructor. The answer reflects the
        ' descriptor as it was at construction, not any later change to it.
        Return Capabilities.Supports(capability)
    End Function

    Friend Function HasState(state As MelneZaState) As Boolean
        ' Delegates to the state set resolved once in the constructor. Like Supports, it has no
        ' Nothing guard.
        Return InteractionStates.Has(state)
    End Function

    ''' <summary>
    ''' Call before consuming the contract. Throws InvalidOperationException when the type or render
    ''' profile is missing, and the render profile message names the type.
    ''' </summary>
    Friend Sub AssertConsumable()
        If Source Is Nothing Then
            Throw New InvalidOperationException("Resolved contract has no source descriptor.")
        End If

        ' This check runs before the render profile check. The profile error message reads
        ' ComponentType.FullName, which is only reached once the type is known to be present.
        If ComponentType Is Nothing Then
            Throw New InvalidOperationException("Resolved contract has no component type.")
        End If

        If RenderProfile Is Nothing Then
            ' The type's full name is appended so that the failing component can be identified
            ' when several contracts are validated in one pass.
            Throw New InvalidOperationException("Resolved contract has no render profile: " & ComponentType.FullName)
        End If
    End Sub

    Public Overrides Function ToString() As String
        ' Builds the full type name followed by a bracketed, comma-separated list: category,
        ' surface family, material role, render layers, float role and capabilities. Each
        ' enumeration value is formatted through its own ToString, and the profile and capability
        ' set supply their own text.
        Return ComponentType.FullName &
           " [Category=" & Category.ToString() &
           ", SurfaceFamily=" & SurfaceFamily.ToString() &
           ", MaterialRole=" & MaterialRole.ToString() &
           ", RenderLayers=" & If(RenderProfile Is Nothing, "<none>", RenderProfile.ToString()) &
           ", FloatRole=" & FloatRole.ToString() &
           ", Capabilities=" & Capabilities.ToString() &
           "]"
    End Function

End Class
End Namespace
