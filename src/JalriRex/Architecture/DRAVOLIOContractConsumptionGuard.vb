' Checks each registered component descriptor against the contract resolved for it, and collects
' every broken rule as one "- " prefixed line in a shared StringBuilder. ValidateOrThrow walks the
' registry and turns the collected lines into one exception. TryValidateDescriptor checks a single
' descriptor and reports success by whether the builder grew. For each descriptor,
' ValidateDescriptor resolves the contract, asserts it is consumable, and then runs six rule
' groups in a fixed order: render layers, capabilities, overlay rules, float rules, input and
' focus, and runtime consumption needs. One bad descriptor does not stop the walk, because the
' rule groups only append and exceptions are caught per descriptor.
Imports JalriRex.Theming


Namespace JalriRex.Architecture
Friend NotInheritable Class DRAVOLIOContractConsumptionGuard
    ''' <summary>
    ''' Blocks creation from outside the class; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Walks DRAVOLIOComponentRegistry.Components in registry order and skips null entries without
    ''' reporting them. Throws InvalidOperationException only after every descriptor has been
    ''' checked, and only if at least one line was appended.
    ''' </summary>
    Friend Shared Sub ValidateOrThrow()
        ' One builder gathers lines from all descriptors, so the final message lists every problem
        ' found rather than only the first.
        Dim errors As New System.Text.StringBuilder()

        For Each d As DRAVOLIOComponentDescriptor In DRAVOLIOComponentRegistry.Components
            If d IsNot Nothing Then
                ValidateDescriptor(d, errors)
            End If
        Next

        If errors.Length > 0 Then
            Throw New InvalidOperationException("DRAVOLIOContractConsumptionGuard validation failed:" & Environment.NewLine & errors.ToString())
        End If
    End Sub

    ''' <summary>
    ''' Returns True when checking this descriptor appended nothing. It compares the builder's
    ''' length before and after, so lines already in the caller's builder do not count against this
    ''' descriptor. A null descriptor appends nothing and therefore returns True.
    ''' </summary>
    Friend Shared Function TryValidateDescriptor(ByVal descriptor As DRAVOLIOComponentDescriptor,
                                                 ByVal errors As System.Text.StringBuilder) As Boolean
        Dim beforeLength As Integer = errors.Length
        ValidateDescriptor(descriptor, errors)
        Return errors.Length = beforeLength

    End Function

    ''' <summary>
    ''' Runs every rule group for one descriptor. A null descriptor is skipped silently. A null
    ''' ComponentType gives one line and stops before resolution.
    ''' </summary>
    Private Shared Sub ValidateDescriptor(ByVal descriptor As DRAVOLIOComponentDescriptor,
                                          ByVal errors As System.Text.StringBuilder)

        If descriptor Is Nothing Then
            Return
        End If

        Dim typeName As String = If(descriptor.ComponentType Is Nothing, "<null>", descriptor.ComponentType.FullName)

        If descriptor.ComponentType Is Nothing Then
            errors.AppendLine("- Descriptor has no ComponentType.")
            Return
        End If

        ' Any exception from resolution, AssertConsumable or a rule group becomes one line that
        ' carries the exception message. Lines that earlier rule groups already appended for this
        ' descriptor stay in the builder, so a failure part-way through can leave both rule lines
        ' and the failure line.
        Try
            Dim resolved As DRAVOLIOResolvedComponentContract = Nothing
            resolved = DRAVOLIOResolvedComponentContractResolver.ResolveRegistered(descriptor)
            ' An unresolved contract gets its own line and skips all rule groups, since most of
            ' them read layers and capabilities from the resolved contract.
            If resolved Is Nothing Then
                errors.AppendLine("- Contract did not resolve for " & typeName)
                Return
            End If

            ' AssertConsumable runs before any rule group. If it throws, the catch below reports
            ' it and no rule group runs for this descriptor.
            resolved.AssertConsumable()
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

    ''' <summary>
    ''' Each declared role must be backed by the render layer that draws it. Each rule is checked on
    ''' its own, so one descriptor can produce up to four lines here.
    ''' </summary>
    Private Shared Sub ValidateRenderProfile(ByVal descriptor As DRAVOLIOComponentDescriptor,
                                             ByVal resolved As DRAVOLIOResolvedComponentContract,
                                             ByVal typeName As String,
                                             ByVal errors As System.Text.StringBuilder)
        If descriptor.ShadowRole <> DRAVOLIOShadowRole.None AndAlso Not resolved.HasLayer(DRAVOLIORenderLayer.Shadow) Then
            errors.AppendLine("- ShadowRole is declared but RenderProfile has no Shadow layer for " & typeName)
        End If

        If descriptor.TypographyRole <> DRAVOLIOTypographyRole.None AndAlso Not resolved.HasLayer(DRAVOLIORenderLayer.Text) Then
            errors.AppendLine("- TypographyRole is declared but RenderProfile has no Text layer for " & typeName)
        End If

        ' None and NotFocusable both count as declaring no focus, so neither needs a Focus layer;
        ' any other FocusRole, such as ModalFocusScope, does.
        If descriptor.FocusRole <> DRAVOLIOFocusRole.None AndAlso
           descriptor.FocusRole <> DRAVOLIOFocusRole.NotFocusable AndAlso
           Not resolved.HasLayer(DRAVOLIORenderLayer.Focus) Then
            errors.AppendLine("- FocusRole is declared but RenderProfile has no Focus layer for " & typeName)
        End If

        If descriptor.OverlayRole <> DRAVOLIOOverlayRole.None AndAlso Not resolved.HasLayer(DRAVOLIORenderLayer.OverlayChrome) Then
            errors.AppendLine("- OverlayRole is declared but RenderProfile has no OverlayChrome layer for " & typeName)
        End If
    End Sub

    ''' <summary>
    ''' Checks declared roles and category against the resolved capability set. Example: a TextInput
    ''' descriptor must resolve both PointerInput and KeyboardInput, so a contract with only
    ''' KeyboardInput yields one line from the pointer rule; PointerAndKeyboard is treated the same
    ''' way.
    ''' </summary>
    Private Shared Sub ValidateCapabilities(ByVal descriptor As DRAVOLIOComponentDescriptor,
                                            ByVal resolved As DRAVOLIOResolvedComponentContract,
                                            ByVal typeName As String,
                                            ByVal errors As System.Text.StringBuilder)
        ' Uses the same None and NotFocusable exclusion as the Focus layer rule, so a focusable
        ' role missing both the layer and the capability yields two lines, one from each method.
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

        ' KeyboardOnly is the one keyboard role left out of this pointer rule, and PointerOnly is
        ' the one pointer role left out of the keyboard rule below. Roles in neither list need no
        ' input capability from this method.
        If (descriptor.InputRole = DRAVOLIOInputRole.PointerOnly OrElse
            descriptor.InputRole = DRAVOLIOInputRole.PointerAndKeyboard OrElse
            descriptor.InputRole = DRAVOLIOInputRole.TextInput OrElse
            descriptor.InputRole = DRAVOLIOInputRole.IMETextInput) AndAlso
            Not resolved.Supports(DRAVOLIOCapability.PointerInput) Then
            errors.AppendLine("- Pointer-capable InputRole does not resolve PointerInput capability for " & typeName)
        End If

        If (descriptor.InputRole = DRAVOLIOInputRole.KeyboardOnly OrElse
            descriptor.InputRole = DRAVOLIOInputRole.PointerAndKeyboard OrElse
            descriptor.InputRole = DRAVOLIOInputRole.TextInput OrElse
            descriptor.InputRole = DRAVOLIOInputRole.IMETextInput) AndAlso
            Not resolved.Supports(DRAVOLIOCapability.KeyboardInput) Then
            errors.AppendLine("- Keyboard-capable InputRole does not resolve KeyboardInput capability for " & typeName)
        End If

    End Sub

    ''' <summary>
    ''' Keeps Float and Overlay apart: FloatRole and the FloatContent category must come together,
    ''' FloatContent may not carry an OverlayRole, and OverlayContent may not carry a FloatRole.
    ''' Example: category FloatContent with FloatRole None and OverlayRole Dialog gets two lines
    ''' here. It also gets one from ValidateOverlayContract, which runs first, for an OverlayRole
    ''' outside OverlayContent.
    ''' </summary>
    Private Shared Sub ValidateFloatContract(ByVal descriptor As DRAVOLIOComponentDescriptor,
                                             ByVal resolved As DRAVOLIOResolvedComponentContract,
                                             ByVal typeName As String,
                                             ByVal errors As System.Text.StringBuilder)
        If descriptor.Category = DRAVOLIOComponentCategory.FloatContent AndAlso descriptor.FloatRole = DRAVOLIOFloatRole.None Then
            errors.AppendLine("- FloatContent must declare FloatRole: " & typeName)
        End If

        If descriptor.FloatRole <> DRAVOLIOFloatRole.None AndAlso Not descriptor.Category = DRAVOLIOComponentCategory.FloatContent Then
            errors.AppendLine("- Component declares FloatRole without being FloatContent: " & typeName)
        End If

        If descriptor.Category = DRAVOLIOComponentCategory.FloatContent AndAlso descriptor.OverlayRole <> DRAVOLIOOverlayRole.None Then
            errors.AppendLine("- FloatContent must not declare OverlayRole: " & typeName)
        End If

        If descriptor.Category = DRAVOLIOComponentCategory.OverlayContent AndAlso descriptor.FloatRole <> DRAVOLIOFloatRole.None Then
            errors.AppendLine("- OverlayContent must not declare FloatRole: " & typeName)
        End If

        ' This overlaps the category rules above, so a descriptor that declares both roles always
        ' gets at least two lines from this method, whatever its category.
        If descriptor.FloatRole <> DRAVOLIOFloatRole.None AndAlso descriptor.OverlayRole <> DRAVOLIOOverlayRole.None Then
            errors.AppendLine("- Component cannot declare both OverlayRole and FloatRole: " & typeName)
        End If

        ' Dialog, Blocking and Picker floats must own a modal focus scope; other FloatRole values
        ' carry no focus requirement here.
        If (descriptor.FloatRole = DRAVOLIOFloatRole.Dialog OrElse descriptor.FloatRole = DRAVOLIOFloatRole.Blocking OrElse descriptor.FloatRole = DRAVOLIOFloatRole.Picker) AndAlso
           descriptor.FocusRole <> DRAVOLIOFocusRole.ModalFocusScope Then
            errors.AppendLine("- Dialog, Blocking, or Picker Float requires ModalFocusScope: " & typeName)
        End If
    End Sub

    ''' <summary>
    ''' Checks that OverlayRole and the OverlayContent category come together, and that Dialog or
    ''' Blocking overlays use ModalFocusScope.
    ''' </summary>
    Private Shared Sub ValidateOverlayContract(ByVal descriptor As DRAVOLIOComponentDescriptor,
                                               ByVal resolved As DRAVOLIOResolvedComponentContract,
                                               ByVal typeName As String,
                                               ByVal errors As System.Text.StringBuilder)

        Dim hasOverlayRole = descriptor.OverlayRole <> DRAVOLIOOverlayRole.None
        Dim isOverlayCategory = descriptor.Category = DRAVOLIOComponentCategory.OverlayContent

        ' An OverlayRole set outside OverlayContent reports this one line and returns. The modal
        ' focus rule below is therefore skipped for such a descriptor, even when its role is
        ' Dialog.
        If hasOverlayRole AndAlso Not isOverlayCategory Then
            errors.AppendLine("- Component declares OverlayRole without being OverlayContent: " & typeName)
            Return
        End If

        If isOverlayCategory AndAlso descriptor.OverlayRole = DRAVOLIOOverlayRole.None Then
            errors.AppendLine("- OverlayContent has no OverlayRole: " & typeName)
        End If

        If (descriptor.OverlayRole = DRAVOLIOOverlayRole.Dialog OrElse descriptor.OverlayRole = DRAVOLIOOverlayRole.Blocking) AndAlso
            descriptor.FocusRole <> DRAVOLIOFocusRole.ModalFocusScope Then
            errors.AppendLine("- Dialog/Blocking overlay must use ModalFocusScope: " & typeName)
        End If
    End Sub

    Private Shared Sub ValidateInputFocusContract(ByVal descriptor As DRAVOLIOComponentDescriptor,
                                                  ByVal resolved As DRAVOLIOResolvedComponentContract,
                                                  ByVal typeName As String,
                                                  ByVal errors As System.Text.StringBuilder)
        ' A null result from DRAVOLIOFocusResolver means no problem. Any returned string is appended as
        ' its own line.
        Dim focusError = DRAVOLIOFocusResolver.ValidateDescriptor(descriptor, resolved, typeName)
        If focusError IsNot Nothing Then
            errors.AppendLine(focusError)
        End If

        ' TextInput and IMETextInput must both pair with MelneZaRole.Input as their
        ' InteractionRole; other input roles have no InteractionRole requirement here.
        If descriptor.InputRole = DRAVOLIOInputRole.TextInput OrElse descriptor.InputRole = DRAVOLIOInputRole.IMETextInput Then
            If descriptor.InteractionRole <> MelneZaRole.Input Then
                errors.AppendLine("- Text input must use InteractionRole.Input: " & typeName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Compares what the resolved contract itself requires at runtime with what it exposes,
    ''' independent of the roles the descriptor declares.
    ''' </summary>
    Private Shared Sub ValidateRuntimeConsumptionRequirements(ByVal resolved As DRAVOLIOResolvedComponentContract,
                                                              ByVal typeName As String,
                                                              ByVal errors As System.Text.StringBuilder)
        If resolved.RequiresMaterialConsumption AndAlso Not resolved.HasLayer(DRAVOLIORenderLayer.Surface) Then
            errors.AppendLine("- Material contract requires Surface layer but RenderProfile does not expose it: " & typeName)
        End If

        If resolved.RequiresShadowConsumption AndAlso Not resolved.HasLayer(DRAVOLIORenderLayer.Shadow) Then
            errors.AppendLine("- Shadow contract requires Shadow layer but RenderProfile does not expose it: " & typeName)
        End If

        If resolved.RequiresFocusConsumption AndAlso Not resolved.Supports(DRAVOLIOCapability.Focusable) Then
            errors.AppendLine("- Focus contract requires Focusable capability but it is missing: " & typeName)
        End If

        ' Input is satisfied by any one of four capabilities. Container counts, so a container
        ' with no pointer, keyboard or text capability still passes.
        If resolved.RequiresInputConsumption AndAlso
           Not resolved.Supports(DRAVOLIOCapability.PointerInput) AndAlso
           Not resolved.Supports(DRAVOLIOCapability.KeyboardInput) AndAlso
           Not resolved.Supports(DRAVOLIOCapability.TextInput) AndAlso
           Not resolved.Supports(DRAVOLIOCapability.Container) Then
            errors.AppendLine("- Input contract requires runtime input capability but none was resolved: " & typeName)
        End If
    End Sub

    ''' <summary>
    ''' Returns True for the four keyboard roles used in ValidateCapabilities plus RoutedContainer,
    ''' and False for every other role.
    ''' </summary>
    Private Shared Function RequiresKeyboard(ByVal inputRole As DRAVOLIOInputRole) As Boolean
        Select Case inputRole
            Case DRAVOLIOInputRole.KeyboardOnly,
                 DRAVOLIOInputRole.PointerAndKeyboard,
                 DRAVOLIOInputRole.TextInput,
                 DRAVOLIOInputRole.IMETextInput,
                 DRAVOLIOInputRole.RoutedContainer
                Return True
            Case Else
                Return False
        End Select
    End Function
End Class
End Namespace
