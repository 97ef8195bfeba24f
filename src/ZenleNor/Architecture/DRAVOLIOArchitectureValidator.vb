' Checks the component registry, the provider manifest and the surface visual style catalog
' against a fixed set of architecture rules, and collects every breach as an error or warning in
' one DRAVOLIOArchitectureValidationResult. Validate reads the registry's descriptors once and
' then runs six passes in a fixed order, all appending to the same result. The descriptor passes
' first check each descriptor's declared roles against each other and against the contract
' registries. They then resolve each descriptor into a DRAVOLIOResolvedComponentContract and check
' that its render layers and capabilities cover those roles. Two reflection passes scan assemblies
' for concrete types that are missing from the registry or from the provider manifest.
Option Strict On
Option Explicit On

Imports System.Text

Imports ZenleNor.Rendering
Imports ZenleNor.Values
Imports ZenleNor.Values.CommonEnums

Namespace ZenleNor.Architecture
    Friend NotInheritable Class DRAVOLIOArchitectureValidator
        ''' <summary>
        ''' The class holds only Shared members, and the Private constructor keeps it from being
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns one result that holds every issue found. The only early exit is a missing
        ''' component list: the result then holds that single error, and none of the other passes
        ''' run, including the provider manifest check that does not use descriptors.
        ''' </summary>
        Friend Shared Function Validate() As DRAVOLIOArchitectureValidationResult
            Dim result As New DRAVOLIOArchitectureValidationResult()
            Dim descriptors As DRAVOLIOComponentDescriptor() = GetDescriptors(result)
            If descriptors Is Nothing Then
                Return result
            End If

            ' Every pass runs even when an earlier one reported errors, and all of them write into
            ' the same result. A single faulty descriptor can therefore produce issues from
            ' several passes. For example, a null ComponentType is reported once in
            ' ValidateSingleDescriptor and can be reported again when its contract is resolved.
            ValidateProviderManifestCoverage(result)
            ValidateRegistryShape(descriptors, result)
            ValidateDescriptorContracts(descriptors, result)
            ValidateSurfaceVisualStyleCatalog(result)
            ValidateContractConsumption(descriptors, result)
            ValidateArchitecturalTypeCoverage(descriptors, result)

            Return result
        End Function

        Private Shared Function GetDescriptors(
            ByVal result As DRAVOLIOArchitectureValidationResult
        ) As DRAVOLIOComponentDescriptor()
            ' A Nothing list is the one case the passes cannot work with, because each of them
            ' walks the returned array.
            If DRAVOLIOComponentRegistry.Components Is Nothing Then
                result.AddIssue(
                    DRAVOLIOArchitectureValidationSeverity.Error,
                    Nothing,
                    "DRAVOLIOComponentRegistry.Components is Nothing."
                )
                Return Nothing
            End If

            ' Each later pass walks the array returned here rather than the registry's collection.
            Return DRAVOLIOComponentRegistry.Components.ToArray()
        End Function

        Private Shared Sub ValidateRegistryShape(
            ByVal descriptors As DRAVOLIOComponentDescriptor(),
            ByVal result As DRAVOLIOArchitectureValidationResult
        )
            ' Groups by Type equality. Null descriptors and null ComponentTypes are left out here
            ' because other steps report them. Three descriptors that share type X form one group,
            ' so X gets one error, not two.
            Dim duplicateTypeGroups =
                descriptors.
                Where(Function(d) d IsNot Nothing AndAlso d.ComponentType IsNot Nothing).
                GroupBy(Function(d) d.ComponentType).
                Where(Function(g) g.Count() > 1)

            For Each g In duplicateTypeGroups
                result.AddIssue(
                    DRAVOLIOArchitectureValidationSeverity.Error,
                    g.Key,
                    "Duplicate ComponentType: " & g.Key.FullName
                )
            Next

            ' The error carries Nothing as its type because a ControlKind group can span several
            ' component types. Descriptors whose ControlKind has no value take no part in the
            ' grouping.
            Dim duplicateKindGroups =
                descriptors.
                Where(Function(d) d IsNot Nothing AndAlso d.ControlKind.HasValue).
                GroupBy(Function(d) d.ControlKind.Value).
                Where(Function(g) g.Count() > 1)

            For Each g In duplicateKindGroups
                result.AddIssue(
                    DRAVOLIOArchitectureValidationSeverity.Error,
                    Nothing,
                    "Duplicate ControlKind: " & g.Key.ToString()
                )
            Next

            ' Reports once for each null entry, so a registry with two null entries yields two
            ' identical errors.
            For Each d In descriptors
                If d Is Nothing Then
                    result.AddIssue(
                        DRAVOLIOArchitectureValidationSeverity.Error,
                        Nothing,
                        "Null descriptor in DRAVOLIOComponentRegistry."
                    )
                End If
            Next
        End Sub

        Private Shared Sub ValidateDescriptorContracts(
            ByVal descriptors As DRAVOLIOComponentDescriptor(),
            ByVal result As DRAVOLIOArchitectureValidationResult
        )
            ' Null entries were already reported by ValidateRegistryShape, so they are skipped
            ' here rather than checked twice.
            For Each d In descriptors
                If d Is Nothing Then
                    Continue For
                End If

                ValidateSingleDescriptor(d, descriptors, result)
            Next
        End Sub

        Private Shared Sub ValidateSingleDescriptor(
            ByVal d As DRAVOLIOComponentDescriptor,
            ByVal descriptors As DRAVOLIOComponentDescriptor(),
            ByVal result As DRAVOLIOArchitectureValidationResult
        )
            Dim t As Type = d.ComponentType
            ' tn is only used in the interface message below, which runs after the null check, so
            ' the "<null>" branch is never shown by this method.
            Dim tn As String =
                If(
                    t Is Nothing,
                    "<null>",
                    t.FullName
                )

            ' Without a type no role check runs for this descriptor. ValidateContractConsumption
            ' still resolves it, with "<null>" as its type name.
            If t Is Nothing Then
                AddError(result, Nothing, "Descriptor has null ComponentType.")
                Return
            End If

            ' A missing interface is reported but does not stop the role checks, so such a
            ' descriptor can collect more errors below.
            If Not GetType(IMASArchitecturalComponent).IsAssignableFrom(t) Then
                AddError(result, t, tn & " does not implement IMASArchitecturalComponent.")
            End If

            ' The four checks are independent, and each one reads only the descriptor's own fields
            ' and the contract registries.
            ValidateCategoryAndKind(d, result)
            ValidateOverlayInputFocus(d, result)
            ValidateFloatInputFocus(d, result)
            ValidateRoleSupport(d, result)
        End Sub

        Private Shared Sub ValidateFloatInputFocus(
            ByVal d As DRAVOLIOComponentDescriptor,
            ByVal result As DRAVOLIOArchitectureValidationResult
        )
            ' Category FloatContent and a FloatRole other than None must appear together.
            ' FloatContent with FloatRole.None fails the first check, and FloatRole.Menu on a
            ' Control fails the second.
            If d.Category = DRAVOLIOComponentCategory.FloatContent AndAlso d.FloatRole = DRAVOLIOFloatRole.None Then
                AddError(result, d.ComponentType, "FloatContent must declare FloatRole.")
            End If

            If d.FloatRole <> DRAVOLIOFloatRole.None AndAlso d.Category <> DRAVOLIOComponentCategory.FloatContent Then
                AddError(result, d.ComponentType, "Component declares FloatRole without being FloatContent.")
            End If

            ' A FloatContent descriptor with an OverlayRole is also reported twice in
            ' ValidateOverlayConsumption: once for the category and once for holding both roles.
            If d.Category = DRAVOLIOComponentCategory.FloatContent AndAlso d.OverlayRole <> DRAVOLIOOverlayRole.None Then
                AddError(result, d.ComponentType, "FloatContent must not declare OverlayRole.")
            End If

            If d.Category = DRAVOLIOComponentCategory.OverlayContent AndAlso d.FloatRole <> DRAVOLIOFloatRole.None Then
                AddError(result, d.ComponentType, "OverlayContent must not declare FloatRole.")
            End If

            ' These five roles are the modal float roles, the same set for which
            ' RequiresFloatDimLayer demands a FloatingDim layer. A Dialog float with
            ' FocusRole.Focusable gets this error.
            If d.FloatRole = DRAVOLIOFloatRole.Dialog OrElse
               d.FloatRole = DRAVOLIOFloatRole.Blocking OrElse
               d.FloatRole = DRAVOLIOFloatRole.Panel OrElse
               d.FloatRole = DRAVOLIOFloatRole.Picker OrElse
               d.FloatRole = DRAVOLIOFloatRole.Explorer Then
                If d.FocusRole <> DRAVOLIOFocusRole.ModalFocusScope Then
                    AddError(result, d.ComponentType, "Dialog, Blocking, Panel, Picker, or Explorer Float requires ModalFocusScope.")
                End If
            End If

            ' The light float roles may use any FocusRole except ModalFocusScope. FloatRoles in
            ' neither list, None included, have no focus rule here.
            If d.FloatRole = DRAVOLIOFloatRole.Popup OrElse
               d.FloatRole = DRAVOLIOFloatRole.Menu OrElse
               d.FloatRole = DRAVOLIOFloatRole.Flyout OrElse
               d.FloatRole = DRAVOLIOFloatRole.Toast OrElse
               d.FloatRole = DRAVOLIOFloatRole.Tooltip Then
                If d.FocusRole = DRAVOLIOFocusRole.ModalFocusScope Then
                    AddError(result, d.ComponentType, "Popup/Menu/Flyout/Toast/Tooltip Float cannot use ModalFocusScope.")
                End If
            End If
        End Sub

        Private Shared Sub ValidateCategoryAndKind(
            ByVal d As DRAVOLIOComponentDescriptor,
            ByVal result As DRAVOLIOArchitectureValidationResult
        )
            ' Only the Control category has to carry a ControlKind, but a ControlKind on any
            ' category is still checked against the family below.
            If d.Category = DRAVOLIOComponentCategory.Control Then
                If Not d.ControlKind.HasValue Then
                    AddError(result, d.ComponentType, "Control component must declare ControlKind.")
                End If
            End If

            If d.ControlKind.HasValue Then
                Dim mappedFamily As SurfaceFamily =
                    MapKindToFamily(d.ControlKind.Value)

                ' When MapKindToFamily returns SurfaceFamily.None, the kind sets no family rule
                ' and any SurfaceFamily is accepted. Otherwise the two must match. If the kind
                ' maps to A and the descriptor uses B, the message reads "ControlKind maps to A
                ' but descriptor uses B."
                If mappedFamily <> SurfaceFamily.None AndAlso
                   mappedFamily <> d.SurfaceFamily Then

                    AddError(
                        result,
                        d.ComponentType,
                        "ControlKind/SurfaceFamily mismatch. " &
                        "ControlKind maps to " & mappedFamily.ToString() &
                        " but descriptor uses " & d.SurfaceFamily.ToString() & "."
                    )
                End If
            End If
        End Sub


        Private Shared Sub ValidateOverlayInputFocus(
            ByVal d As DRAVOLIOComponentDescriptor,
            ByVal result As DRAVOLIOArchitectureValidationResult
        )
            ' The OverlayRole rules below apply to any descriptor that declares an overlay role,
            ' whatever its category. A role outside OverlayContent is reported in
            ' ValidateOverlayConsumption.
            If d.Category = DRAVOLIOComponentCategory.OverlayContent AndAlso
               d.OverlayRole = DRAVOLIOOverlayRole.None Then
                AddError(result, d.ComponentType, "OverlayContent must declare OverlayRole.")
            End If

            ' InputRole.None fails the first check but not the Passive check, so each overlay gets
            ' at most one of these two errors.
            If d.OverlayRole <> DRAVOLIOOverlayRole.None Then
                If d.InputRole = DRAVOLIOInputRole.None Then
                    AddError(
                        result,
                        d.ComponentType,
                        "Overlay component must declare InputRole."
                    )
                End If

                ' Passive input is allowed only for Tooltip and InlineHint overlays. A Menu
                ' overlay with Passive input gets this error, while a Tooltip with Passive input
                ' passes.
                If d.InputRole = DRAVOLIOInputRole.Passive AndAlso
                   Not AllowsPassiveOverlayInput(d.OverlayRole) Then

                    AddError(
                        result,
                        d.ComponentType,
                        "Overlay component must declare active InputRole."
                    )
                End If
            End If

            ' The keyboard roles are KeyboardOnly, PointerAndKeyboard, TextInput and IMETextInput.
            ' Each of them needs a FocusRole that actually takes focus.
            If RequiresKeyboard(d.InputRole) Then
                If d.FocusRole = DRAVOLIOFocusRole.None OrElse
                   d.FocusRole = DRAVOLIOFocusRole.NotFocusable Then

                    AddError(
                        result,
                        d.ComponentType,
                        "Keyboard-capable component must declare FocusRole."
                    )
                End If
            End If

            ' The same InteractionRole condition is reported again as an Error in
            ' ValidateInputFocusConsumption. A text input with the wrong InteractionRole therefore
            ' yields both a warning and an error.
            If d.InputRole = DRAVOLIOInputRole.TextInput OrElse
               d.InputRole = DRAVOLIOInputRole.IMETextInput Then

                If d.InteractionRole <> MelneZaRole.Input Then
                    result.AddIssue(
                        DRAVOLIOArchitectureValidationSeverity.Warning,
                        d.ComponentType,
                        "Text input component should use InteractionRole.Input."
                    )
                End If

                ' This rule is stricter than the keyboard rule above. A TextInput with
                ' ModalFocusScope passes the keyboard check but fails here.
                If d.FocusRole <> DRAVOLIOFocusRole.Focusable AndAlso
                   d.FocusRole <> DRAVOLIOFocusRole.FocusScope Then

                    AddError(
                        result,
                        d.ComponentType,
                        "Text input component requires Focusable or FocusScope."
                    )
                End If
            End If

            ' This check is independent of the overlay checks and applies to every category.
            If d.InteractionRole = MelneZaRole.Selectable AndAlso
               d.InputRole = DRAVOLIOInputRole.Passive Then

                AddError(
                    result,
                    d.ComponentType,
                    "Selectable component cannot use Passive input."
                )
            End If

            ' Modal overlays must own a modal focus scope. Tooltip and InlineHint overlays fall
            ' into neither this list nor the next one, so their FocusRole is not constrained.
            If d.OverlayRole = DRAVOLIOOverlayRole.Dialog OrElse
               d.OverlayRole = DRAVOLIOOverlayRole.Blocking Then

                If d.FocusRole <> DRAVOLIOFocusRole.ModalFocusScope Then
                    AddError(
                        result,
                        d.ComponentType,
                        "Dialog or Blocking overlay requires ModalFocusScope."
                    )
                End If
            End If

            ' ContextMenu falls under the same rule as Menu here, although the float rules above
            ' have no ContextMenu role.
            If d.OverlayRole = DRAVOLIOOverlayRole.Popup OrElse
               d.OverlayRole = DRAVOLIOOverlayRole.Menu OrElse
               d.OverlayRole = DRAVOLIOOverlayRole.ContextMenu OrElse
               d.OverlayRole = DRAVOLIOOverlayRole.Flyout Then

                If d.FocusRole = DRAVOLIOFocusRole.ModalFocusScope Then
                    AddError(
                        result,
                        d.ComponentType,
                        "Popup/Menu/Flyout overlay cannot use ModalFocusScope."
                    )
                End If
            End If
        End Sub

        Private Shared Sub ValidateRoleSupport(
            ByVal d As DRAVOLIOComponentDescriptor,
            ByVal result As DRAVOLIOArchitectureValidationResult
        )
            ' The ElseIf means a None material is reported once, as disallowed, and is never also
            ' looked up in the registry.
            If d.MaterialRole = DRAVOLIOMaterialRole.None Then
                AddError(
                    result,
                    d.ComponentType,
                    "MaterialRole.None is not allowed for architectural components."
                )

            ElseIf Not DRAVOLIOMaterialContractRegistry.IsSupported(d.MaterialRole) Then
                AddError(
                    result,
                    d.ComponentType,
                    "MaterialRole has no registered MaterialProfile: " &
                    d.MaterialRole.ToString()
                )
            End If

            ' The interaction registry is consulted only for non-Passive roles on a real
            ' SurfaceFamily. A Passive component, or one with SurfaceFamily.None, needs no
            ' InteractionProfile.
            If d.InteractionRole = MelneZaRole.None Then
                AddError(
                    result,
                    d.ComponentType,
                    "InteractionRole.None is not allowed for architectural components."
                )

            ElseIf d.InteractionRole <> MelneZaRole.Passive AndAlso
                   d.SurfaceFamily <> SurfaceFamily.None AndAlso
                   Not MelneZaContractRegistry.IsSupported(d.SurfaceFamily) Then

                AddError(
                    result,
                    d.ComponentType,
                    "SurfaceFamily has no registered InteractionProfile: " &
                    d.SurfaceFamily.ToString()
                )
            End If

            ' Shadow support is checked per pair. The same ShadowRole can be supported for one
            ' SurfaceFamily and rejected for another.
            If d.ShadowRole <> DRAVOLIOShadowRole.None AndAlso
               Not DRAVOLIOShadowContractRegistry.IsSupported(d.ShadowRole, d.SurfaceFamily) Then

                AddError(
                    result,
                    d.ComponentType,
                    "SurfaceFamily has no registered ShadowProfile: " &
                    d.SurfaceFamily.ToString() &
                    " for ShadowRole " & d.ShadowRole.ToString()
                )
            End If

            ' Unlike material and shadow, every TypographyRole goes to the registry, None
            ' included. Whether None passes is decided by DRAVOLIOTypographyContractRegistry.
            If Not DRAVOLIOTypographyContractRegistry.IsSupported(d.TypographyRole) Then
                AddError(
                    result,
                    d.ComponentType,
                    "TypographyRole is not registered: " &
                    d.TypographyRole.ToString()
                )
            End If

            ' The two RadiusRole.SurfaceFamily checks run independently. With SurfaceFamily.None
            ' the first one fires, and the second one still asks the radius registry about None.
            If d.RadiusRole = DRAVOLIORadiusRole.SurfaceFamily AndAlso
               d.SurfaceFamily = SurfaceFamily.None Then

                AddError(
                    result,
                    d.ComponentType,
                    "SurfaceFamily.Generic cannot be used with RadiusRole.SurfaceFamily."
                )
            End If

            If d.RadiusRole = DRAVOLIORadiusRole.SurfaceFamily AndAlso
               Not DRAVOLIORadiusContractRegistry.IsSupported(d.SurfaceFamily) Then

                AddError(
                    result,
                    d.ComponentType,
                    "SurfaceFamily has no registered RadiusProfile: " &
                    d.SurfaceFamily.ToString()
                )
            End If

            ' The three theme roles must each be set. Their combination is then checked by the
            ' theme registry below.
            If d.ThemeSurfaceRole = ZenleNorSurfaceRole.None Then
                AddError(
                    result,
                    d.ComponentType,
                    "ThemeSurfaceRole.None is not allowed for architectural components."
                )
            End If

            If d.ThemeColorRole = ZenleNorColorRole.None Then
                AddError(
                    result,
                    d.ComponentType,
                    "ThemeColorRole.None is not allowed for architectural components."
                )
            End If

            If d.ThemeStateRole = ZenleNorStateRole.None Then
                AddError(
                    result,
                    d.ComponentType,
                    "ThemeStateRole.None is not allowed for architectural components."
                )
            End If

            ' The theme registry writes its findings into the builder, and each non-empty line
            ' becomes its own error. The text is split only on Environment.NewLine, so "A" and "B"
            ' separated by that sequence yield two errors, while lines joined by any other
            ' separator stay one error.
            Dim themeErrors As New StringBuilder()
            ZenleNorContractRegistry.ValidateThemeForDescriptor(d, themeErrors)
            If themeErrors.Length > 0 Then
                For Each errorLine As String In themeErrors.ToString().Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
                    AddError(result, d.ComponentType, errorLine)
                Next
            End If
        End Sub

        Private Shared Sub ValidateSurfaceVisualStyleCatalog(
            ByVal result As DRAVOLIOArchitectureValidationResult
        )
            Dim styles As DRAVOLIOSurfaceVisualStyle() = DRAVOLIOSurfaceVisualStyleRegistry.RegisteredStyles()
            ' A missing or empty catalog gives one error, and the per-style checks are skipped.
            If styles Is Nothing OrElse styles.Length = 0 Then
                AddError(result, Nothing, "SurfaceVisualStyleRegistry has no registered styles.")
                Return
            End If

            For Each visualStyle As DRAVOLIOSurfaceVisualStyle In styles
                If visualStyle Is Nothing Then
                    AddError(result, Nothing, "SurfaceVisualStyleRegistry contains a null style.")
                    Continue For
                End If

                ' A Nothing Id is treated as empty, and an Id of spaces trims to empty. The error
                ' does not stop the later checks, so their messages then show an empty Id.
                Dim styleId As String = (If(visualStyle.Id, String.Empty)).Trim()
                If styleId.Length = 0 Then
                    AddError(result, Nothing, "SurfaceVisualStyle has an empty Id.")
                End If

                Dim architectureSurfaceFamily As SurfaceFamily =
                    DRAVOLIOSurfaceVisualStyleRegistry.ResolveArchitectureSurfaceFamily(visualStyle.SurfaceRole)
                ' Without an architectural family neither the radius nor the shadow profile can be
                ' looked up, so only this error is reported for the style.
                If architectureSurfaceFamily = SurfaceFamily.None Then
                    AddError(
                        result,
                        Nothing,
                        "SurfaceVisualStyle has no architectural SurfaceFamily mapping: " &
                        styleId &
                        " / SurfaceRole=" & visualStyle.SurfaceRole.ToString()
                    )
                Else
                    If Not DRAVOLIORadiusContractRegistry.IsSupported(architectureSurfaceFamily) Then
                        AddError(
                            result,
                            Nothing,
                            "SurfaceVisualStyle architectural SurfaceFamily has no RadiusProfile: " &
                            styleId &
                            " / " &
                            architectureSurfaceFamily.ToString()
                        )
                    End If

                    ' The shadow role is derived from the style's SurfaceRole. Roles that map to
                    ' ShadowRole.None skip the shadow check.
                    Dim shadowRole As DRAVOLIOShadowRole =
                        ResolveSurfaceVisualStyleShadowRole(visualStyle.SurfaceRole)
                    If shadowRole <> DRAVOLIOShadowRole.None AndAlso
                       Not DRAVOLIOShadowContractRegistry.IsSupported(shadowRole, architectureSurfaceFamily) Then

                        AddError(
                            result,
                            Nothing,
                            "SurfaceVisualStyle architectural SurfaceFamily has no ShadowProfile: " &
                            styleId &
                            " / " &
                            architectureSurfaceFamily.ToString() &
                            " / ShadowRole=" &
                            shadowRole.ToString()
                        )
                    End If
                End If
            Next
        End Sub

        Private Shared Function ResolveSurfaceVisualStyleShadowRole(
            ByVal surfaceRole As DRAVOLIOSurfaceRole
        ) As DRAVOLIOShadowRole
            ' DropDown maps to the same shadow as Popup, and FilePicker to the same shadow as
            ' Dialog. Card, Control and ApplicationChrome all map to Soft, and any other
            ' SurfaceRole maps to None.
            Select Case surfaceRole
                Case DRAVOLIOSurfaceRole.Toast
                    Return DRAVOLIOShadowRole.Toast
                Case DRAVOLIOSurfaceRole.Popup, DRAVOLIOSurfaceRole.DropDown
                    Return DRAVOLIOShadowRole.Popup
                Case DRAVOLIOSurfaceRole.Dialog, DRAVOLIOSurfaceRole.FilePicker
                    Return DRAVOLIOShadowRole.Dialog
                Case DRAVOLIOSurfaceRole.PanelShell
                    Return DRAVOLIOShadowRole.Shell
                Case DRAVOLIOSurfaceRole.Card, DRAVOLIOSurfaceRole.Control, DRAVOLIOSurfaceRole.ApplicationChrome
                    Return DRAVOLIOShadowRole.Soft
                Case Else
                    Return DRAVOLIOShadowRole.None
            End Select
        End Function

        Private Shared Sub ValidateContractConsumption(
            ByVal descriptors As DRAVOLIOComponentDescriptor(),
            ByVal result As DRAVOLIOArchitectureValidationResult
        )
            For Each d In descriptors
                If d Is Nothing Then
                    Continue For
                End If

                Dim resolved As DRAVOLIOResolvedComponentContract = Nothing
                ' typeName only labels messages and may be "<null>", because this pass does not
                ' skip descriptors whose ComponentType is Nothing.
                Dim typeName As String =
                    If(
                        d.ComponentType Is Nothing,
                        "<null>",
                        d.ComponentType.FullName
                    )

                ' Any exception from resolving or asserting becomes one error for this descriptor.
                ' If ResolveRegistered returns Nothing, the AssertConsumable call throws and lands
                ' here too.
                Try
                    resolved = DRAVOLIOResolvedComponentContractResolver.ResolveRegistered(d)
                    resolved.AssertConsumable()

                Catch ex As Exception
                    AddError(
                        result,
                        d.ComponentType,
                        "Contract consumption failed for " & typeName & ": " & ex.Message
                    )
                    ' Skipping to the next descriptor means the five checks below only ever
                    ' receive a resolved contract that exists and passed AssertConsumable.
                    Continue For
                End Try

                ' The five checks only add issues and do not depend on each other's results.
                ValidateRenderProfileConsumption(d, resolved, typeName, result)
                ValidateCapabilityConsumption(d, resolved, typeName, result)
                ValidateOverlayConsumption(d, typeName, result)
                ValidateInputFocusConsumption(d, resolved, typeName, result)
                ValidateRuntimeConsumptionRequirements(resolved, typeName, result)
            Next
        End Sub

        Private Shared Sub ValidateRenderProfileConsumption(
            ByVal d As DRAVOLIOComponentDescriptor,
            ByVal resolved As DRAVOLIOResolvedComponentContract,
            ByVal typeName As String,
            ByVal result As DRAVOLIOArchitectureValidationResult
        )
            ' Each declared role must be backed by the matching render layer in the resolved
            ' profile. For example, a ShadowRole other than None with no Shadow layer gets an
            ' error.
            If d.ShadowRole <> DRAVOLIOShadowRole.None AndAlso
               Not resolved.HasLayer(DRAVOLIORenderLayer.Shadow) Then

                AddError(
                    result,
                    d.ComponentType,
                    "ShadowRole is declared but RenderProfile has no Shadow layer for " & typeName
                )
            End If

            If d.TypographyRole <> DRAVOLIOTypographyRole.None AndAlso
               Not resolved.HasLayer(DRAVOLIORenderLayer.Text) Then

                AddError(
                    result,
                    d.ComponentType,
                    "TypographyRole is declared but RenderProfile has no Text layer for " & typeName
                )
            End If

            ' None and NotFocusable are treated as "no focus" in the same way here, in
            ' ValidateCapabilityConsumption and in ValidateOverlayInputFocus.
            If d.FocusRole <> DRAVOLIOFocusRole.None AndAlso
               d.FocusRole <> DRAVOLIOFocusRole.NotFocusable AndAlso
               Not resolved.HasLayer(DRAVOLIORenderLayer.Focus) Then

                AddError(
                    result,
                    d.ComponentType,
                    "FocusRole is declared but RenderProfile has no Focus layer for " & typeName
                )
            End If

            ' OverlayRole and FloatRole both need the FloatingChrome layer. The descriptor checks
            ' forbid declaring both roles, so normally at most one of these two checks applies.
            If d.OverlayRole <> DRAVOLIOOverlayRole.None AndAlso
               Not resolved.HasLayer(DRAVOLIORenderLayer.FloatingChrome) Then

                AddError(
                    result,
                    d.ComponentType,
                    "OverlayRole is declared but RenderProfile has no FloatingChrome layer for " & typeName
                )
            End If

            If d.FloatRole <> DRAVOLIOFloatRole.None AndAlso
               Not resolved.HasLayer(DRAVOLIORenderLayer.FloatingChrome) Then

                AddError(
                    result,
                    d.ComponentType,
                    "FloatRole is declared but RenderProfile has no FloatingChrome layer for " & typeName
                )
            End If

            ' A modal float needs both FloatingChrome, checked above, and FloatingDim. A Panel
            ' float with only FloatingChrome gets this error, while a Popup float needs only
            ' FloatingChrome.
            If RequiresFloatDimLayer(d.FloatRole) AndAlso
               Not resolved.HasLayer(DRAVOLIORenderLayer.FloatingDim) Then

                AddError(
                    result,
                    d.ComponentType,
                    "Modal FloatRole is declared but RenderProfile has no FloatingDim layer for " & typeName
                )
            End If
        End Sub

        Private Shared Sub ValidateCapabilityConsumption(
            ByVal d As DRAVOLIOComponentDescriptor,
            ByVal resolved As DRAVOLIOResolvedComponentContract,
            ByVal typeName As String,
            ByVal result As DRAVOLIOArchitectureValidationResult
        )
            ' Mirrors the Focus layer check above on the capability side, so a focus-taking role
            ' needs both the layer and the Focusable capability.
            If d.FocusRole <> DRAVOLIOFocusRole.None AndAlso
               d.FocusRole <> DRAVOLIOFocusRole.NotFocusable AndAlso
               Not resolved.Supports(DRAVOLIOCapability.Focusable) Then

                AddError(
                    result,
                    d.ComponentType,
                    "FocusRole is declared but capabilities do not include Focusable for " & typeName
                )
            End If

            If d.Category = DRAVOLIOComponentCategory.OverlayContent AndAlso
               Not resolved.Supports(DRAVOLIOCapability.OverlayContent) Then

                AddError(
                    result,
                    d.ComponentType,
                    "OverlayContent category does not resolve OverlayContent capability for " & typeName
                )
            End If

            ' The pointer and keyboard role sets overlap. PointerAndKeyboard, TextInput and
            ' IMETextInput need both the PointerInput and the KeyboardInput capabilities, and can
            ' fail both checks.
            If IsPointerCapable(d.InputRole) AndAlso
               Not resolved.Supports(DRAVOLIOCapability.PointerInput) Then

                AddError(
                    result,
                    d.ComponentType,
                    "Pointer-capable InputRole does not resolve PointerInput capability for " & typeName
                )
            End If

            If RequiresKeyboard(d.InputRole) AndAlso
               Not resolved.Supports(DRAVOLIOCapability.KeyboardInput) Then

                AddError(
                    result,
                    d.ComponentType,
                    "Keyboard-capable InputRole does not resolve KeyboardInput capability for " & typeName
                )
            End If

            If d.Category = DRAVOLIOComponentCategory.FloatContent AndAlso
               Not resolved.Supports(DRAVOLIOCapability.FloatContent) Then

                AddError(
                    result,
                    d.ComponentType,
                    "FloatContent category does not resolve FloatContent capability for " & typeName
                )
            End If
        End Sub

        Private Shared Sub ValidateOverlayConsumption(
            ByVal d As DRAVOLIOComponentDescriptor,
            ByVal typeName As String,
            ByVal result As DRAVOLIOArchitectureValidationResult
        )
            ' This pass works only on the descriptor's own fields, which is why it takes no
            ' resolved contract.
            Dim declaresOverlay As Boolean =
                d.OverlayRole <> DRAVOLIOOverlayRole.None
            Dim isOverlayCategory As Boolean =
                d.Category = DRAVOLIOComponentCategory.OverlayContent

            If declaresOverlay AndAlso
               Not isOverlayCategory Then

                AddError(
                    result,
                    d.ComponentType,
                    "Component declares OverlayRole without being OverlayContent: " & typeName
                )
            End If

            ' Both roles together are rejected whatever the category. A FloatContent descriptor
            ' with an OverlayRole fails both checks here.
            If d.FloatRole <> DRAVOLIOFloatRole.None AndAlso
               d.OverlayRole <> DRAVOLIOOverlayRole.None Then

                AddError(
                    result,
                    d.ComponentType,
                    "Component cannot declare both OverlayRole and FloatRole: " & typeName
                )
            End If
        End Sub

        Private Shared Sub ValidateInputFocusConsumption(
            ByVal d As DRAVOLIOComponentDescriptor,
            ByVal resolved As DRAVOLIOResolvedComponentContract,
            ByVal typeName As String,
            ByVal result As DRAVOLIOArchitectureValidationResult
        )
            ' The focus resolver returns Nothing when the descriptor passes. Any string it returns
            ' is added unchanged as the error message.
            Dim focusIssue As String =
                DRAVOLIOFocusResolver.ValidateDescriptor(d, resolved, typeName)
            If focusIssue IsNot Nothing Then
                AddError(result, d.ComponentType, focusIssue)
            End If

            ' This is the Error counterpart of the warning in ValidateOverlayInputFocus, and it
            ' names the type in the message.
            If d.InputRole = DRAVOLIOInputRole.TextInput OrElse
               d.InputRole = DRAVOLIOInputRole.IMETextInput Then

                If d.InteractionRole <> MelneZaRole.Input Then
                    AddError(
                        result,
                        d.ComponentType,
                        "Text input must use InteractionRole.Input: " & typeName
                    )
                End If
            End If
        End Sub

        Private Shared Sub ValidateRuntimeConsumptionRequirements(
            ByVal resolved As DRAVOLIOResolvedComponentContract,
            ByVal typeName As String,
            ByVal result As DRAVOLIOArchitectureValidationResult
        )
            ' These checks read the requirements that the resolved contract itself reports, and
            ' they tag issues with resolved.ComponentType instead of the descriptor's type.
            If resolved.RequiresMaterialConsumption AndAlso
               Not resolved.HasLayer(DRAVOLIORenderLayer.Surface) Then
                AddError(
                    result,
                    resolved.ComponentType,
                    "Material contract requires Surface layer but RenderProfile does not expose it: " & typeName
                )
            End If

            If resolved.RequiresShadowConsumption AndAlso
               Not resolved.HasLayer(DRAVOLIORenderLayer.Shadow) Then
                AddError(
                    result,
                    resolved.ComponentType,
                    "Shadow contract requires Shadow layer but RenderProfile does not expose it: " & typeName
                )
            End If

            If resolved.RequiresFocusConsumption AndAlso
               Not resolved.Supports(DRAVOLIOCapability.Focusable) Then
                AddError(
                    result,
                    resolved.ComponentType,
                    "Focus contract requires Focusable capability but it is missing: " & typeName
                )
            End If

            ' Any one of the four capabilities satisfies the input requirement, Container
            ' included. Only a contract that resolves none of them gets this error.
            If resolved.RequiresInputConsumption AndAlso
               Not resolved.Supports(DRAVOLIOCapability.PointerInput) AndAlso
               Not resolved.Supports(DRAVOLIOCapability.KeyboardInput) AndAlso
               Not resolved.Supports(DRAVOLIOCapability.TextInput) AndAlso
               Not resolved.Supports(DRAVOLIOCapability.Container) Then
                AddError(
                    result,
                    resolved.ComponentType,
                    "Input contract requires runtime input capability but none was resolved: " & typeName
                )
            End If
        End Sub

        Private Shared Sub ValidateArchitecturalTypeCoverage(
            ByVal descriptors As DRAVOLIOComponentDescriptor(),
            ByVal result As DRAVOLIOArchitectureValidationResult
        )
            ' Descriptors with a null type cannot match any scanned type, so they are dropped
            ' before the comparison.
            Dim descriptorTypes As Type() =
                descriptors.
                Where(Function(d) d IsNot Nothing AndAlso d.ComponentType IsNot Nothing).
                Select(Function(d) d.ComponentType).
                ToArray()

            Dim allTypes As Type()
            Try
                ' Only the assembly that defines IMASArchitecturalComponent is scanned. Component
                ' types in other assemblies are never checked for registration.
                allTypes = GetType(IMASArchitecturalComponent).Assembly.GetTypes()
            Catch ex As System.Reflection.ReflectionTypeLoadException
                result.AddIssue(
                    DRAVOLIOArchitectureValidationSeverity.Warning,
                    Nothing,
                    "Architectural type coverage used partial type loading."
                )
                ' ex.Types holds Nothing for each type that failed to load. The types that did
                ' load are still scanned.
                allTypes =
                    ex.Types.
                    Where(Function(t) t IsNot Nothing).
                    ToArray()
            End Try

            ' DRAVOLIOComponentIntrospection.IsConcreteArchitecturalType decides which scanned
            ' types must be registered.
            Dim concreteComponentTypes As Type() =
                allTypes.
                Where(Function(t) DRAVOLIOComponentIntrospection.IsConcreteArchitecturalType(t)).
                ToArray()

            ' Every qualifying type that no descriptor names gets its own error, tagged with that
            ' type. The Contains call scans the array linearly for each type.
            For Each t In concreteComponentTypes
                If Not descriptorTypes.Contains(t) Then
                    AddError(
                        result,
                        t,
                        "Architectural component is not registered in DRAVOLIOComponentRegistry."
                    )
                End If
            Next
        End Sub

        Private Shared Sub ValidateProviderManifestCoverage(
            ByVal result As DRAVOLIOArchitectureValidationResult
        )
            ' Both provider contracts go through the same comparison: concrete implementations
            ' found by reflection must each appear in the matching manifest list.
            CompareProviderManifestCoverage(
                GetType(IMASComponentRegistrationProvider),
                GetComponentRegistrationManifestProviderTypes(result),
                "component registration",
                result
            )
            CompareProviderManifestCoverage(
                GetType(IMASComponentRelationProvider),
                GetComponentRelationManifestProviderTypes(result),
                "component relation",
                result
            )
        End Sub

        Private Shared Function GetComponentRegistrationManifestProviderTypes(
            ByVal result As DRAVOLIOArchitectureValidationResult
        ) As Type()
            ' If the manifest throws, the error is recorded and an empty list is returned. Every
            ' concrete registration provider is then also reported as not listed.
            Try
                Return GetManifestProviderTypes(
                    DRAVOLIOArchitectureProviderManifest.GetComponentRegistrationProviders()
                )
            Catch ex As Exception
                AddError(
                    result,
                    Nothing,
                    "Component registration provider manifest failed: " & ex.Message
                )
                Return Array.Empty(Of Type)()
            End Try
        End Function

        Private Shared Function GetComponentRelationManifestProviderTypes(
            ByVal result As DRAVOLIOArchitectureValidationResult
        ) As Type()
            ' The same fallback as for registration providers: a failing relation manifest yields
            ' one error, plus one "not listed" error for each concrete relation provider.
            Try
                Return GetManifestProviderTypes(
                    DRAVOLIOArchitectureProviderManifest.GetComponentRelationProviders()
                )
            Catch ex As Exception
                AddError(
                    result,
                    Nothing,
                    "Component relation provider manifest failed: " & ex.Message
                )
                Return Array.Empty(Of Type)()
            End Try
        End Function

        ''' <summary>
        ''' Compares by runtime type, so an instance of a subclass counts for the subclass, not its
        ''' base. Distinct collapses several instances of one type into one entry, and null entries
        ''' are ignored.
        ''' </summary>
        Private Shared Function GetManifestProviderTypes(Of TProvider)(
            ByVal providers As IReadOnlyList(Of TProvider)
        ) As Type()
            If providers Is Nothing Then
                Return Array.Empty(Of Type)()
            End If

            Return (
                From provider In providers
                Where provider IsNot Nothing
                Select providerType = provider.GetType()
            ).Distinct().
              ToArray()
        End Function

        Private Shared Sub CompareProviderManifestCoverage(
            ByVal providerContract As Type,
            ByVal manifestProviderTypes As Type(),
            ByVal providerLabel As String,
            ByVal result As DRAVOLIOArchitectureValidationResult
        )
            ' A Nothing contract means there is nothing to compare, so no issue is added.
            If providerContract Is Nothing Then
                Return
            End If

            Dim concreteProviderTypes As Type() =
                GetConcreteProviderTypes(providerContract, providerLabel, result)
            ' A Nothing manifest list is treated as empty, so every concrete provider is then
            ' reported.
            Dim registeredTypes As New HashSet(Of Type)(
                If(manifestProviderTypes, Array.Empty(Of Type)())
            )

            ' Issues appear in the ordinal FullName order set by GetConcreteProviderTypes, so
            ' repeated runs list them the same way.
            For Each providerType In concreteProviderTypes
                If providerType Is Nothing Then
                    Continue For
                End If

                If Not registeredTypes.Contains(providerType) Then
                    AddError(
                        result,
                        providerType,
                        "Concrete " & providerLabel &
                        " provider is not listed in DRAVOLIOArchitectureProviderManifest: " &
                        providerType.FullName
                    )
                End If
            Next
        End Sub

        Private Shared Function GetConcreteProviderTypes(
            ByVal providerContract As Type,
            ByVal providerLabel As String,
            ByVal result As DRAVOLIOArchitectureValidationResult
        ) As Type()
            ' Providers are looked for in the validator's own assembly, which may differ from the
            ' assembly that ValidateArchitecturalTypeCoverage scans.
            Dim providerAssembly As System.Reflection.Assembly =
                GetType(DRAVOLIOArchitectureValidator).Assembly

            Dim allTypes As Type()
            Try
                allTypes = providerAssembly.GetTypes()
            Catch ex As System.Reflection.ReflectionTypeLoadException
                ' A partial load is recorded in the discovery diagnostics and also added as a
                ' warning, and the types that did load are still compared.
                DRAVOLIOArchitectureProviderDiscoveryDiagnostics.RecordReflectionTypeLoadFailure(
                    providerLabel & " provider manifest coverage",
                    ex
                )
                result.AddIssue(
                    DRAVOLIOArchitectureValidationSeverity.Warning,
                    Nothing,
                    "Provider manifest coverage used partial type loading for " &
                    providerLabel & " providers."
                )
                allTypes =
                    ex.Types.
                    Where(Function(t) t IsNot Nothing).
                    ToArray()
            End Try

            If allTypes Is Nothing Then
                Return Array.Empty(Of Type)()
            End If

            ' Keeps only types that can be instantiated, meaning neither abstract nor interfaces,
            ' and that implement the contract. Sorting by FullName with an ordinal comparer gives
            ' a fixed order that does not depend on culture.
            Return allTypes.
                Where(Function(t)
                          Return t IsNot Nothing AndAlso
                                 Not t.IsAbstract AndAlso
                                 Not t.IsInterface AndAlso
                                 providerContract.IsAssignableFrom(t)
                      End Function).
                OrderBy(Function(t) t.FullName, System.StringComparer.Ordinal).
                ToArray()
        End Function

        ''' <summary>
        ''' The two text roles count as both pointer and keyboard input, so they appear in this set
        ''' and in RequiresKeyboard.
        ''' </summary>
        Private Shared Function IsPointerCapable(ByVal inputRole As DRAVOLIOInputRole) As Boolean
            Return inputRole = DRAVOLIOInputRole.PointerOnly OrElse
                   inputRole = DRAVOLIOInputRole.PointerAndKeyboard OrElse
                   inputRole = DRAVOLIOInputRole.TextInput OrElse
                   inputRole = DRAVOLIOInputRole.IMETextInput
        End Function

        ''' <summary>
        ''' PointerOnly is the only input role that is pointer-capable but does not require the
        ''' keyboard.
        ''' </summary>
        Private Shared Function RequiresKeyboard(ByVal inputRole As DRAVOLIOInputRole) As Boolean
            Return inputRole = DRAVOLIOInputRole.KeyboardOnly OrElse
                   inputRole = DRAVOLIOInputRole.PointerAndKeyboard OrElse
                   inputRole = DRAVOLIOInputRole.TextInput OrElse
                   inputRole = DRAVOLIOInputRole.IMETextInput
        End Function

        ''' <summary>
        ''' Tooltip and InlineHint are the only overlay roles allowed to take no active input.
        ''' </summary>
        Private Shared Function AllowsPassiveOverlayInput(
            ByVal role As DRAVOLIOOverlayRole
        ) As Boolean
            Select Case role
                Case DRAVOLIOOverlayRole.Tooltip, DRAVOLIOOverlayRole.InlineHint
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Every check goes through this helper to report an Error. Warnings call result.AddIssue
        ''' directly.
        ''' </summary>
        Private Shared Sub AddError(
            ByVal result As DRAVOLIOArchitectureValidationResult,
            ByVal componentType As Type,
            ByVal message As String
        )
            result.AddIssue(
                DRAVOLIOArchitectureValidationSeverity.Error,
                componentType,
                message
            )
        End Sub

        ''' <summary>
        ''' Lists the same five modal float roles that ValidateFloatInputFocus requires to use
        ''' ModalFocusScope.
        ''' </summary>
        Private Shared Function RequiresFloatDimLayer(ByVal role As DRAVOLIOFloatRole) As Boolean
            Select Case role
                Case DRAVOLIOFloatRole.Dialog,
                     DRAVOLIOFloatRole.Blocking,
                     DRAVOLIOFloatRole.Panel,
                     DRAVOLIOFloatRole.Picker,
                     DRAVOLIOFloatRole.Explorer
                    Return True
                Case Else
                    Return False
            End Select
        End Function

    End Class
End Namespace
