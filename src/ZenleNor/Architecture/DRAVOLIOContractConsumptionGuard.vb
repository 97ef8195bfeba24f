' Checks at startup that every registered descriptor resolves into a consumable contract and that
' its declared roles agree with each other and with what the resolved contract exposes.
' ValidateOrThrow walks DRAVOLIOComponentRegistry.Components and runs ValidateDescriptor on each
' descriptor. Every problem becomes a "- " line in one shared StringBuilder, and a single
' InvalidOperationException is thrown at the end, so all failures are reported together. For each
' descriptor the resolver runs first and AssertConsumable must pass before the rule groups run.
' Any exception from resolving or from a rule becomes an error line instead of ending the loop.
Option Strict On
Option Explicit On

Imports System.Text

Namespace ZenleNor.Architecture

	''' <summary>
	''' Runtime/startup validation that resolved component contracts can actually be consumed by the contract chain.
	''' 
	''' This guard validates:
	''' - descriptor has complete contract metadata
	''' - contract resolver can resolve the descriptor
	''' - RenderProfile can expose roles declared by the descriptor
	''' - capabilities can satisfy declared input/focus roles
	''' - drawers have enough information to avoid type/ControlKind shortcuts
	'''
	''' It must remain deterministic and side-effect free.
	''' </summary>
	Friend NotInheritable Class DRAVOLIOContractConsumptionGuard

		Private Sub New()
		End Sub

		''' <summary>
		''' Reads the raw registry list rather than the descriptor cache, so a descriptor without
		''' ComponentType reaches ValidateDescriptor and gets reported. Duplicate types are left to
		''' the cache build.
		''' </summary>
		Friend Shared Sub ValidateOrThrow()
			Dim errors As New StringBuilder()

			For Each descriptor In DRAVOLIOComponentRegistry.Components
				If descriptor Is Nothing Then Continue For
				ValidateDescriptor(descriptor, errors)
			Next

			' An empty builder means every descriptor passed, and the method returns without
			' throwing.
			If errors.Length > 0 Then
				Throw New InvalidOperationException(
			    "DRAVOLIOContractConsumptionGuard validation failed:" & Environment.NewLine &
			    errors.ToString())
			End If
		End Sub

		''' <summary>
		''' Compares the builder length before and after, so the result reflects only this
		''' descriptor. Example: a builder holding 40 characters that still holds 40 gives True,
		''' whatever earlier errors it contains.
		''' </summary>
		Friend Shared Function TryValidateDescriptor(
		descriptor As DRAVOLIOComponentDescriptor,
		errors As StringBuilder) As Boolean

			Dim before = errors.Length
			ValidateDescriptor(descriptor, errors)
			Return errors.Length = before
		End Function

		Private Shared Sub ValidateDescriptor(descriptor As DRAVOLIOComponentDescriptor, errors As StringBuilder)
			' A null descriptor adds nothing, so TryValidateDescriptor reports it as valid.
			If descriptor Is Nothing Then Return

			Dim typeName =
				If(descriptor.ComponentType Is Nothing, "<null>", descriptor.ComponentType.FullName)

			' Without a type nothing can be resolved, so this adds one line and skips every other
			' rule.
			If descriptor.ComponentType Is Nothing Then
				errors.AppendLine("- Descriptor has no ComponentType.")
				Return
			End If

			' An exception from the resolver, AssertConsumable or any rule becomes one line
			' carrying ex.Message. Rule groups after the one that threw are skipped for that
			' descriptor, but lines already appended stay.
			Try
				Dim resolved = DRAVOLIOResolvedComponentContractResolver.ResolveRegistered(descriptor)

				If resolved Is Nothing Then
					errors.AppendLine("- Contract did not resolve for " & typeName)
					Return
				End If

				' Runs before the rule groups, so a contract that fails here reports only the
				' exception message.
				resolved.AssertConsumable()

				' The call order here sets the order of lines in the final message; the overlay
				' rules run before the float rules.
				ValidateRenderProfile(descriptor, resolved, typeName, errors)
				ValidateCapabilities(descriptor, resolved, typeName, errors)
				ValidateOverlayContract(descriptor, resolved, typeName, errors)
				ValidateFloatContract(descriptor, resolved, typeName, errors)
				ValidateInputFocusContract(descriptor, resolved, typeName, errors)
				ValidateRuntimeConsumptionRequirements(resolved, typeName, errors)

			Catch ex As Exception
				errors.AppendLine("- Contract consumption failed for " & typeName & ": " & ex.Message)
			End Try
		End Sub

		Private Shared Sub ValidateRenderProfile(
		descriptor As DRAVOLIOComponentDescriptor,
		resolved As DRAVOLIOResolvedComponentContract,
		typeName As String,
		errors As StringBuilder)

			' Each rule in this method pairs a role other than None with the render layer that
			' role needs.
			If descriptor.ShadowRole <> DRAVOLIOShadowRole.None AndAlso
		Not resolved.HasLayer(DRAVOLIORenderLayer.Shadow) Then

				errors.AppendLine("- ShadowRole is declared but RenderProfile has no Shadow layer for " & typeName)
			End If

			If descriptor.TypographyRole <> DRAVOLIOTypographyRole.None AndAlso
		Not resolved.HasLayer(DRAVOLIORenderLayer.Text) Then

				errors.AppendLine("- TypographyRole is declared but RenderProfile has no Text layer for " & typeName)
			End If

			' Both None and NotFocusable count as undeclared focus, so only a real focus role
			' needs the Focus layer.
			If descriptor.FocusRole <> DRAVOLIOFocusRole.None AndAlso
		descriptor.FocusRole <> DRAVOLIOFocusRole.NotFocusable AndAlso
		Not resolved.HasLayer(DRAVOLIORenderLayer.Focus) Then

				errors.AppendLine("- FocusRole is declared but RenderProfile has no Focus layer for " & typeName)
			End If

			' Overlay and float roles both need FloatingChrome.
			If descriptor.OverlayRole <> DRAVOLIOOverlayRole.None AndAlso
		Not resolved.HasLayer(DRAVOLIORenderLayer.FloatingChrome) Then

				errors.AppendLine("- OverlayRole is declared but RenderProfile has no FloatingChrome layer for " & typeName)
			End If

			If descriptor.FloatRole <> DRAVOLIOFloatRole.None AndAlso
		Not resolved.HasLayer(DRAVOLIORenderLayer.FloatingChrome) Then

				errors.AppendLine("- FloatRole is declared but RenderProfile has no FloatingChrome layer for " & typeName)
			End If

			' The five modal float roles also need FloatingDim. Example: Dialog needs
			' FloatingChrome and FloatingDim, while Popup needs only FloatingChrome.
			If RequiresFloatDimLayer(descriptor.FloatRole) AndAlso
		Not resolved.HasLayer(DRAVOLIORenderLayer.FloatingDim) Then

				errors.AppendLine("- Modal FloatRole is declared but RenderProfile has no FloatingDim layer for " & typeName)
			End If
		End Sub

		Private Shared Sub ValidateCapabilities(
		descriptor As DRAVOLIOComponentDescriptor,
		resolved As DRAVOLIOResolvedComponentContract,
		typeName As String,
		errors As StringBuilder)

			' Uses the same undeclared-focus test as the Focus layer rule, here against the
			' Focusable capability.
			If descriptor.FocusRole <> DRAVOLIOFocusRole.None AndAlso
		descriptor.FocusRole <> DRAVOLIOFocusRole.NotFocusable AndAlso
		Not resolved.Supports(DRAVOLIOCapability.Focusable) Then

				errors.AppendLine("- FocusRole is declared but capabilities do not include Focusable for " & typeName)
			End If

			If descriptor.Category = DRAVOLIOComponentCategory.OverlayContent AndAlso
		Not resolved.Supports(DRAVOLIOCapability.OverlayContent) Then

				errors.AppendLine("- OverlayContent category does not resolve OverlayContent capability for " & typeName)
			End If

			If descriptor.Category = DRAVOLIOComponentCategory.FloatContent AndAlso
		Not resolved.Supports(DRAVOLIOCapability.FloatContent) Then

				errors.AppendLine("- FloatContent category does not resolve FloatContent capability for " & typeName)
			End If

			' PointerAndKeyboard, TextInput and IMETextInput appear in both this list and the
			' keyboard list, so they need both PointerInput and KeyboardInput. PointerOnly needs
			' only PointerInput, and Passive triggers neither rule.
			If descriptor.InputRole = DRAVOLIOInputRole.PointerOnly OrElse
		descriptor.InputRole = DRAVOLIOInputRole.PointerAndKeyboard OrElse
		descriptor.InputRole = DRAVOLIOInputRole.TextInput OrElse
		descriptor.InputRole = DRAVOLIOInputRole.IMETextInput Then

				If Not resolved.Supports(DRAVOLIOCapability.PointerInput) Then
					errors.AppendLine("- Pointer-capable InputRole does not resolve PointerInput capability for " & typeName)
				End If
			End If

			If descriptor.InputRole = DRAVOLIOInputRole.KeyboardOnly OrElse
		descriptor.InputRole = DRAVOLIOInputRole.PointerAndKeyboard OrElse
		descriptor.InputRole = DRAVOLIOInputRole.TextInput OrElse
		descriptor.InputRole = DRAVOLIOInputRole.IMETextInput Then

				If Not resolved.Supports(DRAVOLIOCapability.KeyboardInput) Then
					errors.AppendLine("- Keyboard-capable InputRole does not resolve KeyboardInput capability for " & typeName)
				End If
			End If
		End Sub

		Private Shared Sub ValidateFloatContract(
		descriptor As DRAVOLIOComponentDescriptor,
		resolved As DRAVOLIOResolvedComponentContract,
		typeName As String,
		errors As StringBuilder)

			' Category and FloatRole must agree in both directions. Example: an OverlayContent
			' component with FloatRole Menu adds the "without being FloatContent" line and the
			' "OverlayContent must not declare FloatRole" line.
			If descriptor.Category = DRAVOLIOComponentCategory.FloatContent AndAlso
		descriptor.FloatRole = DRAVOLIOFloatRole.None Then

				errors.AppendLine("- FloatContent must declare FloatRole: " & typeName)
			End If

			If descriptor.FloatRole <> DRAVOLIOFloatRole.None AndAlso
		descriptor.Category <> DRAVOLIOComponentCategory.FloatContent Then

				errors.AppendLine("- Component declares FloatRole without being FloatContent: " & typeName)
			End If

			If descriptor.Category = DRAVOLIOComponentCategory.FloatContent AndAlso
		descriptor.OverlayRole <> DRAVOLIOOverlayRole.None Then

				errors.AppendLine("- FloatContent must not declare OverlayRole: " & typeName)
			End If

			If descriptor.Category = DRAVOLIOComponentCategory.OverlayContent AndAlso
		descriptor.FloatRole <> DRAVOLIOFloatRole.None Then

				errors.AppendLine("- OverlayContent must not declare FloatRole: " & typeName)
			End If

			' This rule overlaps the rules above. A component with both roles set usually gets
			' several lines, because the overlay rules already flagged it.
			If descriptor.FloatRole <> DRAVOLIOFloatRole.None AndAlso
		descriptor.OverlayRole <> DRAVOLIOOverlayRole.None Then

				errors.AppendLine("- Component cannot declare both OverlayRole and FloatRole: " & typeName)
			End If

			' The same five roles as in RequiresFloatDimLayer must use ModalFocusScope, while the
			' non-modal roles below must not. Float roles in neither list have no focus constraint
			' here.
			If descriptor.FloatRole = DRAVOLIOFloatRole.Dialog OrElse
		descriptor.FloatRole = DRAVOLIOFloatRole.Blocking OrElse
		descriptor.FloatRole = DRAVOLIOFloatRole.Panel OrElse
		descriptor.FloatRole = DRAVOLIOFloatRole.Picker OrElse
		descriptor.FloatRole = DRAVOLIOFloatRole.Explorer Then

				If descriptor.FocusRole <> DRAVOLIOFocusRole.ModalFocusScope Then
					errors.AppendLine("- Dialog, Blocking, Panel, Picker, or Explorer Float requires ModalFocusScope: " & typeName)
				End If
			End If

			If descriptor.FloatRole = DRAVOLIOFloatRole.Popup OrElse
		descriptor.FloatRole = DRAVOLIOFloatRole.Menu OrElse
		descriptor.FloatRole = DRAVOLIOFloatRole.Flyout OrElse
		descriptor.FloatRole = DRAVOLIOFloatRole.Toast OrElse
		descriptor.FloatRole = DRAVOLIOFloatRole.Tooltip Then

				If descriptor.FocusRole = DRAVOLIOFocusRole.ModalFocusScope Then
					errors.AppendLine("- Popup/Menu/Flyout/Toast/Tooltip Float cannot use ModalFocusScope: " & typeName)
				End If
			End If

		End Sub

		Private Shared Sub ValidateOverlayContract(
		descriptor As DRAVOLIOComponentDescriptor,
		resolved As DRAVOLIOResolvedComponentContract,
		typeName As String,
		errors As StringBuilder)

			Dim hasOverlayRole = descriptor.OverlayRole <> DRAVOLIOOverlayRole.None
			Dim isOverlayContent = descriptor.Category = DRAVOLIOComponentCategory.OverlayContent

			' The early return means a non-OverlayContent component with a Dialog overlay and no
			' ModalFocusScope reports only this line.
			If hasOverlayRole AndAlso Not isOverlayContent Then
				errors.AppendLine("- Component declares OverlayRole without being OverlayContent: " & typeName)
				Return
			End If

			If isOverlayContent AndAlso descriptor.OverlayRole = DRAVOLIOOverlayRole.None Then
				errors.AppendLine("- OverlayContent has no OverlayRole: " & typeName)
			End If

			' Only Dialog and Blocking overlays carry a focus constraint; other overlay roles
			' accept any FocusRole here.
			If descriptor.OverlayRole = DRAVOLIOOverlayRole.Dialog OrElse
		descriptor.OverlayRole = DRAVOLIOOverlayRole.Blocking Then

				If descriptor.FocusRole <> DRAVOLIOFocusRole.ModalFocusScope Then
					errors.AppendLine("- Dialog/Blocking overlay must use ModalFocusScope: " & typeName)
				End If
			End If

		End Sub
		Private Shared Sub ValidateInputFocusContract(
		descriptor As DRAVOLIOComponentDescriptor,
		resolved As DRAVOLIOResolvedComponentContract,
		typeName As String,
		errors As StringBuilder)

			' The focus resolver returns Nothing when the descriptor is valid, or a ready-made
			' line that is appended unchanged.
			Dim focusError = DRAVOLIOFocusResolver.ValidateDescriptor(descriptor, resolved, typeName)
			If focusError IsNot Nothing Then
				errors.AppendLine(focusError)
			End If

			' Text input roles must also use InteractionRole Input. Example: a TextInput component
			' with any other InteractionRole adds a line even when its capabilities are complete.
			If descriptor.InputRole = DRAVOLIOInputRole.TextInput OrElse
		descriptor.InputRole = DRAVOLIOInputRole.IMETextInput Then

				If descriptor.InteractionRole <> MelneZaRole.Input Then
					errors.AppendLine("- Text input must use InteractionRole.Input: " & typeName)
				End If
			End If
		End Sub

		Private Shared Sub ValidateRuntimeConsumptionRequirements(
		resolved As DRAVOLIOResolvedComponentContract,
		typeName As String,
		errors As StringBuilder)

			' These rules read requirement flags from the resolved contract, not the descriptor's
			' roles.
			If resolved.RequiresMaterialConsumption AndAlso
		Not resolved.HasLayer(DRAVOLIORenderLayer.Surface) Then

				errors.AppendLine("- Material contract requires Surface layer but RenderProfile does not expose it: " & typeName)
			End If

			If resolved.RequiresShadowConsumption AndAlso
		Not resolved.HasLayer(DRAVOLIORenderLayer.Shadow) Then

				errors.AppendLine("- Shadow contract requires Shadow layer but RenderProfile does not expose it: " & typeName)
			End If

			If resolved.RequiresFocusConsumption AndAlso
		Not resolved.Supports(DRAVOLIOCapability.Focusable) Then

				errors.AppendLine("- Focus contract requires Focusable capability but it is missing: " & typeName)
			End If

			' Any one of the four capabilities satisfies the input requirement, Container
			' included; the rule fails only when all four are missing.
			If resolved.RequiresInputConsumption AndAlso
		Not resolved.Supports(DRAVOLIOCapability.PointerInput) AndAlso
		Not resolved.Supports(DRAVOLIOCapability.KeyboardInput) AndAlso
		Not resolved.Supports(DRAVOLIOCapability.TextInput) AndAlso
		Not resolved.Supports(DRAVOLIOCapability.Container) Then

				errors.AppendLine("- Input contract requires runtime input capability but none was resolved: " & typeName)
			End If
		End Sub

		''' <summary>
		''' Covers the four keyboard roles used in ValidateCapabilities plus RoutedContainer.
		''' </summary>
		Private Shared Function RequiresKeyboard(inputRole As DRAVOLIOInputRole) As Boolean
			Return inputRole = DRAVOLIOInputRole.KeyboardOnly OrElse
			   inputRole = DRAVOLIOInputRole.PointerAndKeyboard OrElse
			   inputRole = DRAVOLIOInputRole.TextInput OrElse
			   inputRole = DRAVOLIOInputRole.IMETextInput OrElse
			   inputRole = DRAVOLIOInputRole.RoutedContainer
		End Function

		''' <summary>
		''' The five modal float roles; ValidateFloatContract uses the same set for its
		''' ModalFocusScope rule.
		''' </summary>
		Private Shared Function RequiresFloatDimLayer(role As DRAVOLIOFloatRole) As Boolean
			Return role = DRAVOLIOFloatRole.Dialog OrElse
			   role = DRAVOLIOFloatRole.Blocking OrElse
			   role = DRAVOLIOFloatRole.Panel OrElse
			   role = DRAVOLIOFloatRole.Picker OrElse
			   role = DRAVOLIOFloatRole.Explorer
		End Function

	End Class

End Namespace
