' Decides which focus roles, input roles and render or capability settings may be combined, and
' answers focus questions for resolved component contracts. DRAVOLIOFocusContractRegistry holds
' rule checks that work purely on enum values and simple inputs. DRAVOLIOFocusResolver applies
' those rules to a resolved contract, and its ValidateDescriptor runs them in a fixed order to
' report the first broken rule. DRAVOLIOCompositeContentFocusPolicy puts visibility and enabled
' checks in front of the resolver. None of the classes holds state, and all are reached through
' shared functions.
Option Strict On
Option Explicit On

Namespace ZenleNor.Architecture

    Friend NotInheritable Class DRAVOLIOFocusContractRegistry

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Only these three roles can hold focus. None and NotFocusable cannot.
        ''' </summary>
        Friend Shared Function IsFocusableRole(ByVal role As DRAVOLIOFocusRole) As Boolean
            Return role = DRAVOLIOFocusRole.Focusable OrElse
                   role = DRAVOLIOFocusRole.FocusScope OrElse
                   role = DRAVOLIOFocusRole.ModalFocusScope
        End Function

        ''' <summary>
        ''' Accepts exactly the five named roles; any other value of the enum type returns False.
        ''' </summary>
        Friend Shared Function IsSupported(ByVal role As DRAVOLIOFocusRole) As Boolean

            Select Case role
                Case DRAVOLIOFocusRole.None,
                     DRAVOLIOFocusRole.Focusable,
                     DRAVOLIOFocusRole.FocusScope,
                     DRAVOLIOFocusRole.ModalFocusScope,
                     DRAVOLIOFocusRole.NotFocusable
                    Return True

                Case Else
                    Return False
            End Select

        End Function

        ''' <summary>
        ''' Five input roles need keyboard focus. PointerOnly and any role not listed do not, so
        ''' they pass AllowsInputRole with any focus role.
        ''' </summary>
        Friend Shared Function RequiresKeyboardFocus(ByVal inputRole As DRAVOLIOInputRole) As Boolean
            Return inputRole = DRAVOLIOInputRole.KeyboardOnly OrElse
                   inputRole = DRAVOLIOInputRole.PointerAndKeyboard OrElse
                   inputRole = DRAVOLIOInputRole.TextInput OrElse
                   inputRole = DRAVOLIOInputRole.IMETextInput OrElse
                   inputRole = DRAVOLIOInputRole.RoutedContainer
        End Function

        ''' <summary>
        ''' Both text roles are also in RequiresKeyboardFocus, so every role that is true here is
        ''' true there as well.
        ''' </summary>
        Friend Shared Function RequiresTextFocus(ByVal inputRole As DRAVOLIOInputRole) As Boolean
            Return inputRole = DRAVOLIOInputRole.TextInput OrElse
                   inputRole = DRAVOLIOInputRole.IMETextInput
        End Function

        ''' <summary>
        ''' Passes when the input role needs no keyboard; otherwise the focus role must be
        ''' focusable. Example: PointerAndKeyboard with NotFocusable returns False, and with
        ''' FocusScope returns True.
        ''' </summary>
        Friend Shared Function AllowsInputRole(ByVal inputRole As DRAVOLIOInputRole,
                                               ByVal focusRole As DRAVOLIOFocusRole) As Boolean

            If Not RequiresKeyboardFocus(inputRole) Then Return True
            Return IsFocusableRole(focusRole)

        End Function

        ''' <summary>
        ''' Stricter than AllowsInputRole for text, because ModalFocusScope is rejected here.
        ''' Example: TextInput with ModalFocusScope passes AllowsInputRole but fails this check.
        ''' </summary>
        Friend Shared Function AllowsTextInputRole(ByVal inputRole As DRAVOLIOInputRole,
                                                   ByVal focusRole As DRAVOLIOFocusRole) As Boolean

            If Not RequiresTextFocus(inputRole) Then Return True
            Return focusRole = DRAVOLIOFocusRole.Focusable OrElse
                   focusRole = DRAVOLIOFocusRole.FocusScope

        End Function

        ''' <summary>
        ''' Only ModalFocusScope is restricted. A Dialog or Blocking overlay allows it in any
        ''' category; otherwise the category must be one of the four listed. Example:
        ''' ModalFocusScope in an unlisted category with any other overlay role returns False.
        ''' </summary>
        Friend Shared Function AllowsModalScope(ByVal category As DRAVOLIOComponentCategory,
                                                ByVal overlayRole As DRAVOLIOOverlayRole,
                                                ByVal focusRole As DRAVOLIOFocusRole) As Boolean

            If focusRole <> DRAVOLIOFocusRole.ModalFocusScope Then Return True
            If overlayRole = DRAVOLIOOverlayRole.Dialog OrElse overlayRole = DRAVOLIOOverlayRole.Blocking Then Return True

            Select Case category
                Case DRAVOLIOComponentCategory.OverlayContent,
                     DRAVOLIOComponentCategory.Shell,
                     DRAVOLIOComponentCategory.DialogContent,
                     DRAVOLIOComponentCategory.FloatContent
                    Return True

                Case Else
                    Return False
            End Select

        End Function

        ''' <summary>
        ''' Non-focusable roles pass without the profile being looked at. A focusable role fails
        ''' with a Nothing profile and otherwise needs the Focus layer.
        ''' </summary>
        Friend Shared Function AllowsFocusVisual(ByVal focusRole As DRAVOLIOFocusRole,
                                                 ByVal renderProfile As DRAVOLIORenderProfile) As Boolean

            If Not IsFocusableRole(focusRole) Then Return True
            If renderProfile Is Nothing Then Return False

            Return renderProfile.HasLayer(DRAVOLIORenderLayer.Focus)

        End Function

        ''' <summary>
        ''' Non-focusable roles pass; focusable ones need the Focusable capability in the set.
        ''' </summary>
        Friend Shared Function AllowsFocusCapability(ByVal focusRole As DRAVOLIOFocusRole,
                                                     ByVal capabilities As DRAVOLIOCapabilitySet) As Boolean
            If Not IsFocusableRole(focusRole) Then Return True
            Return capabilities.Supports(DRAVOLIOCapability.Focusable)
        End Function

    End Class

    Friend NotInheritable Class DRAVOLIOFocusResolver

        Private Sub New()
        End Sub

        ''' <summary>
        ''' A Nothing contract throws, and AssertConsumable runs before any role check. The focus
        ''' role and the Focusable capability must both hold, which is the same pairing
        ''' AllowsFocusCapability demands at validation time.
        ''' </summary>
        Friend Shared Function CanReceiveKeyboardFocus(ByVal contract As DRAVOLIOResolvedComponentContract) As Boolean

            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

            contract.AssertConsumable()

            Return DRAVOLIOFocusContractRegistry.IsFocusableRole(contract.FocusRole) AndAlso
                   contract.Supports(DRAVOLIOCapability.Focusable)

        End Function

        ''' <summary>
        ''' Pointer focus first requires keyboard eligibility, which also handles the null check.
        ''' KeyboardOnly and RoutedContainer are then excluded, while PointerOnly is allowed because
        ''' the keyboard check looks only at focus role and capability.
        ''' </summary>
        Friend Shared Function CanReceivePointerFocus(ByVal contract As DRAVOLIOResolvedComponentContract) As Boolean

            If Not CanReceiveKeyboardFocus(contract) Then Return False

            Return contract.InputRole = DRAVOLIOInputRole.PointerOnly OrElse
                   contract.InputRole = DRAVOLIOInputRole.PointerAndKeyboard OrElse
                   contract.InputRole = DRAVOLIOInputRole.TextInput OrElse
                   contract.InputRole = DRAVOLIOInputRole.IMETextInput

        End Function

        ''' <summary>
        ''' Unlike the keyboard and focus-ring checks, this method and IsModalFocusScope skip
        ''' AssertConsumable and read the role directly.
        ''' </summary>
        Friend Shared Function IsFocusScope(ByVal contract As DRAVOLIOResolvedComponentContract) As Boolean

            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

            Return contract.FocusRole = DRAVOLIOFocusRole.FocusScope OrElse
                   contract.FocusRole = DRAVOLIOFocusRole.ModalFocusScope

        End Function

        Friend Shared Function IsModalFocusScope(ByVal contract As DRAVOLIOResolvedComponentContract) As Boolean

            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

            Return contract.FocusRole = DRAVOLIOFocusRole.ModalFocusScope

        End Function

        ''' <summary>
        ''' True only for a focusable role whose contract has the Focus render layer;
        ''' AllowsFocusVisual makes the same demand at validation time.
        ''' </summary>
        Friend Shared Function RequiresFocusRing(ByVal contract As DRAVOLIOResolvedComponentContract) As Boolean

            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

            contract.AssertConsumable()

            Return DRAVOLIOFocusContractRegistry.IsFocusableRole(contract.FocusRole) AndAlso
                   contract.HasLayer(DRAVOLIORenderLayer.Focus)

        End Function

        ''' <summary>
        ''' Runs the rules in a fixed order and returns only the first failure, as a line starting
        ''' with "- ", or Nothing when all rules pass. The role checks read the descriptor, while
        ''' the visual and capability checks read the resolved contract's RenderProfile and
        ''' Capabilities.
        ''' </summary>
        Friend Shared Function ValidateDescriptor(ByVal descriptor As DRAVOLIOComponentDescriptor,
                                                  ByVal resolved As DRAVOLIOResolvedComponentContract,
                                                  ByVal typeName As String) As String

            If descriptor Is Nothing Then
                Return "- Focus validation received a null descriptor."
            End If

            If resolved Is Nothing Then
                Return "- Focus validation received a null resolved contract for " & typeName
            End If

            ' Support is checked first, so the later rules only see the known focus roles.
            If Not DRAVOLIOFocusContractRegistry.IsSupported(descriptor.FocusRole) Then
                Return "- Unsupported FocusRole for " & typeName &
                       ": " & descriptor.FocusRole.ToString()
            End If

            If Not DRAVOLIOFocusContractRegistry.AllowsInputRole(descriptor.InputRole, descriptor.FocusRole) Then
                Return "- Keyboard-capable component has no valid focus contract: " & typeName
            End If

            ' This is reached only after AllowsInputRole has passed, so the only failure left here
            ' is a text role paired with ModalFocusScope.
            If Not DRAVOLIOFocusContractRegistry.AllowsTextInputRole(descriptor.InputRole, descriptor.FocusRole) Then
                Return "- Text input must use Focusable or FocusScope: " & typeName
            End If

            If Not DRAVOLIOFocusContractRegistry.AllowsModalScope(descriptor.Category, descriptor.OverlayRole, descriptor.FocusRole) Then
                Return "- ModalFocusScope is only legal for modal overlay/dialog/shell contracts: " & typeName
            End If

            If Not DRAVOLIOFocusContractRegistry.AllowsFocusVisual(descriptor.FocusRole, resolved.RenderProfile) Then
                Return "- FocusRole is declared but RenderProfile has no Focus layer for " & typeName
            End If

            If Not DRAVOLIOFocusContractRegistry.AllowsFocusCapability(descriptor.FocusRole, resolved.Capabilities) Then
                Return "- FocusRole is declared but capabilities do not include Focusable for " & typeName
            End If

            Return Nothing

        End Function

    End Class

    Friend NotInheritable Class DRAVOLIOCompositeContentFocusPolicy

        Private Sub New()
        End Sub

        Friend Shared Function CanReceiveKeyboardFocus(ByVal contract As DRAVOLIOResolvedComponentContract,
                                                       ByVal visible As Boolean,
                                                       ByVal enabled As Boolean) As Boolean

            ' Visibility and enabled are checked before the null check, so a hidden or disabled
            ' component returns False even when the contract is Nothing.
            If Not visible OrElse Not enabled Then Return False
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

            Return DRAVOLIOFocusResolver.CanReceiveKeyboardFocus(contract)

        End Function

        Friend Shared Function AllowsPointerFocusForCompositeContent(ByVal contract As DRAVOLIOResolvedComponentContract,
                                                                     ByVal visible As Boolean,
                                                                     ByVal enabled As Boolean,
                                                                     Optional ByVal allowPointerTextEntry As Boolean = False) As Boolean

            If Not visible OrElse Not enabled Then Return False
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

            contract.AssertConsumable()

            ' Text roles are refused pointer focus unless allowPointerTextEntry is True; other
            ' roles go straight to the resolver's pointer rules.
            If Not allowPointerTextEntry AndAlso DRAVOLIOFocusContractRegistry.RequiresTextFocus(contract.InputRole) Then Return False

            Return DRAVOLIOFocusResolver.CanReceivePointerFocus(contract)

        End Function

        Friend Shared Function AllowsOuterFocusRingForCompositeContent(ByVal contract As DRAVOLIOResolvedComponentContract,
                                                                       ByVal visible As Boolean,
                                                                       ByVal enabled As Boolean,
                                                                       ByVal hasKeyboardFocus As Boolean) As Boolean
            ' Once the guards pass and AssertConsumable returns, this method returns False, so
            ' composite content gets no outer focus ring from it.
            If Not visible OrElse Not enabled OrElse Not hasKeyboardFocus Then Return False
            If contract Is Nothing Then Throw New ArgumentNullException(NameOf(contract))

            contract.AssertConsumable()

            Return False
        End Function

    End Class

End Namespace
