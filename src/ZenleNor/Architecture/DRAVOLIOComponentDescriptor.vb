' Holds one immutable record of role metadata for a single architectural component type. Instances
' come only from the generic Create factory, which takes the type from T; T must implement
' IMASArchitecturalComponent, so a descriptor can only name a component type. The private
' constructor rejects a null type and copies every argument into a read-only property. The
' optional parameters of Create let callers leave out the less common roles, which then take fixed
' defaults.
Option Strict On
Option Explicit On

Imports ZenleNor.Values.CommonEnums

Namespace ZenleNor.Architecture

	''' <summary>
	''' Internal architectural descriptor for a concrete IMASArchitecturalComponent.
	''' 
	''' This descriptor is pure static metadata. It does not contain fallback logic,
	''' runtime policy, visual decisions or component-specific shortcuts.
	'''
	''' Interaction capability is intentionally not treated as a base capability.
	''' Interactive behavior must be expressed through InteractionRole, Input/Focus roles,
	''' or explicit legacy compatibility declarations.
	''' </summary>
	Friend NotInheritable Class DRAVOLIOComponentDescriptor

		''' <summary>
		''' The descriptor cache keys its map by this type, so two descriptors for the same type
		''' make the cache build throw.
		''' </summary>
		Friend ReadOnly Property ComponentType As Type
		Friend ReadOnly Property Category As DRAVOLIOComponentCategory
		''' <summary>
		''' Nullable; it stays Nothing unless a caller passes a value to Create.
		''' </summary>
		Friend ReadOnly Property ControlKind As ControlKind?
		Friend ReadOnly Property SurfaceFamily As SurfaceFamily
		Friend ReadOnly Property MaterialRole As DRAVOLIOMaterialRole
		Friend ReadOnly Property InteractionRole As MelneZaRole
		Friend ReadOnly Property ShadowRole As DRAVOLIOShadowRole
		Friend ReadOnly Property RadiusRole As DRAVOLIORadiusRole
		Friend ReadOnly Property TypographyRole As DRAVOLIOTypographyRole
		Friend ReadOnly Property ThemeSurfaceRole As ZenleNorSurfaceRole
		Friend ReadOnly Property ThemeColorRole As ZenleNorColorRole
		Friend ReadOnly Property ThemeStateRole As ZenleNorStateRole
		Friend ReadOnly Property OverlayRole As DRAVOLIOOverlayRole
		Friend ReadOnly Property FloatRole As DRAVOLIOFloatRole
		''' <summary>
		''' The consumption guard checks InputRole against the PointerInput and KeyboardInput
		''' capabilities; Create defaults it to Passive, which neither of those checks covers.
		''' </summary>
		Friend ReadOnly Property InputRole As DRAVOLIOInputRole
		''' <summary>
		''' The guard treats both None and NotFocusable as "no focus declared", so the Create
		''' default NotFocusable needs no Focus layer and no Focusable capability.
		''' </summary>
		Friend ReadOnly Property FocusRole As DRAVOLIOFocusRole

		''' <summary>
		''' Private so that every instance goes through Create; controlKind is third here but is an
		''' optional trailing parameter of Create.
		''' </summary>
		Private Sub New(componentType As Type,
		category As DRAVOLIOComponentCategory,
		controlKind As ControlKind?,
		surfaceFamily As SurfaceFamily,
		materialRole As DRAVOLIOMaterialRole,
		interactionRole As MelneZaRole,
		shadowRole As DRAVOLIOShadowRole,
		radiusRole As DRAVOLIORadiusRole,
		typographyRole As DRAVOLIOTypographyRole,
		themeSurfaceRole As ZenleNorSurfaceRole,
		themeColorRole As ZenleNorColorRole,
		themeStateRole As ZenleNorStateRole,
		overlayRole As DRAVOLIOOverlayRole,
		floatRole As DRAVOLIOFloatRole,
		inputRole As DRAVOLIOInputRole,
		focusRole As DRAVOLIOFocusRole)

			' Create always passes GetType(T), so this check can only fail for a direct call from
			' inside the class.
			If componentType Is Nothing Then
				Throw New ArgumentNullException(NameOf(componentType))
			End If

			Me.ComponentType = componentType
			Me.Category = category
			Me.ControlKind = controlKind
			Me.SurfaceFamily = surfaceFamily
			Me.MaterialRole = materialRole
			Me.InteractionRole = interactionRole
			Me.ShadowRole = shadowRole
			Me.RadiusRole = radiusRole
			Me.TypographyRole = typographyRole
			Me.ThemeSurfaceRole = themeSurfaceRole
			Me.ThemeColorRole = themeColorRole
			Me.ThemeStateRole = themeStateRole
			Me.OverlayRole = overlayRole
			Me.FloatRole = floatRole
			Me.InputRole = inputRole
			Me.FocusRole = focusRole
		End Sub

		''' <summary>
		''' Example: Create(Of X)(...) given only the nine required roles yields ControlKind
		''' Nothing, TypographyRole None, OverlayRole None, FloatRole None, InputRole Passive and
		''' FocusRole NotFocusable.
		''' </summary>
		Friend Shared Function Create(Of T As IMASArchitecturalComponent)(
		category As DRAVOLIOComponentCategory,
		surfaceFamily As SurfaceFamily,
		materialRole As DRAVOLIOMaterialRole,
		interactionRole As MelneZaRole,
		shadowRole As DRAVOLIOShadowRole,
		radiusRole As DRAVOLIORadiusRole,
		themeSurfaceRole As ZenleNorSurfaceRole,
		themeColorRole As ZenleNorColorRole,
		themeStateRole As ZenleNorStateRole,
		Optional controlKind As ControlKind? = Nothing,
		Optional typographyRole As DRAVOLIOTypographyRole = DRAVOLIOTypographyRole.None,
		Optional overlayRole As DRAVOLIOOverlayRole = DRAVOLIOOverlayRole.None,
		Optional floatRole As DRAVOLIOFloatRole = DRAVOLIOFloatRole.None,
		Optional inputRole As DRAVOLIOInputRole = DRAVOLIOInputRole.Passive,
		Optional focusRole As DRAVOLIOFocusRole = DRAVOLIOFocusRole.NotFocusable) As DRAVOLIOComponentDescriptor

			' Reorders the factory arguments into constructor order, with GetType(T) as the
			' component type.
			Return New DRAVOLIOComponentDescriptor(
			GetType(T),
			category,
			controlKind,
			surfaceFamily,
			materialRole,
			interactionRole,
			shadowRole,
			radiusRole,
			typographyRole,
			themeSurfaceRole,
			themeColorRole,
			themeStateRole,
			overlayRole,
			floatRole,
			inputRole,
			focusRole)
		End Function

	End Class

End Namespace
