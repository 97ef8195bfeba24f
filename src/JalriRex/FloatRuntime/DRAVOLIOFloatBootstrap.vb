' Builds the default set of float descriptors and adds them to a DRAVOLIOFloatRegistry.
' RegisterDefaultFloats calls one factory per float kind. Each factory returns a new descriptor
' holding a key from DRAVOLIOFloatKeys, plus its slot, scope, layer, capabilities, presentation
' and queue and replace rules. RegisterIfMissing then adds a descriptor only when the registry
' does not already report its key, so a descriptor placed there earlier keeps that key. The
' defaults fall into three bands by layer: the Modal ones open in 180 ms over a dimmed background,
' the Interactive menus open in 120 ms, and the Passive tooltip and toast open in 80 ms.
Namespace JalriRex.FloatRuntime

    Friend NotInheritable Class DRAVOLIOFloatBootstrap

        ''' <summary>
        ''' Private so the class cannot be instantiated; every member is Shared and is reached
        ''' through RegisterDefaultFloats.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Registers the twelve default descriptors in a fixed order. Each Create call runs before
        ''' its key is checked, so a fresh descriptor is built and then dropped when the key is
        ''' already present. Calling this twice adds nothing the second time, as long as the
        ''' registry's Contains reports keys added by Register.
        ''' </summary>
        Friend Shared Sub RegisterDefaultFloats(registry As DRAVOLIOFloatRegistry)
            ' A null registry is rejected here because RegisterIfMissing does not check it and
            ' would fail on its first Contains call.
            If registry Is Nothing Then
                Throw New ArgumentNullException(NameOf(registry))
            End If

            ' Descriptors reach Register in the order of these calls, and a skipped key does not
            ' affect the calls after it. All twelve defaults set RequiresOwnerKey True and
            ' Standard easing.
            RegisterIfMissing(registry, CreateMessageBoxDescriptor())
            RegisterIfMissing(registry, CreatePanelDescriptor())
            RegisterIfMissing(registry, CreateFormPanelDescriptor())
            RegisterIfMissing(registry, CreateFilePickerDescriptor())
            RegisterIfMissing(registry, CreateFileExplorerDescriptor())
            RegisterIfMissing(registry, CreateFileExplorerViewModeMenuDescriptor())
            RegisterIfMissing(registry, CreateDropDownMenuDescriptor())
            RegisterIfMissing(registry, CreateContextMenuDescriptor())
            RegisterIfMissing(registry, CreateTooltipDescriptor())
            RegisterIfMissing(registry, CreateBottomSheetDescriptor())
            RegisterIfMissing(registry, CreateSidePanelDescriptor())
            RegisterIfMissing(registry, CreateToastDescriptor())
        End Sub

        ''' <summary>
        ''' A toast takes pointer input only. Without OwnsFocus,
        ''' DRAVOLIOFloatFocusManager.CaptureForOpening never makes it the focus owner. It sits on the
        ''' Passive layer in the System slot, with no dimming and an 80 ms fade. It is one of only
        ''' two defaults with CanReplaceSameOwner False, and the other is the message box.
        ''' </summary>
        Private Shared Function CreateToastDescriptor() As DRAVOLIOFloatDescriptor
            ' The toast differs from the tooltip, the other Passive-layer default, in its System
            ' slot, its Toast category, its PointerInput capability and its CanReplaceSameOwner
            ' False. Both use Fullscreen placement with DimBackground off and a zero DimOpacity,
            ' so nothing behind them is darkened.
            Return New DRAVOLIOFloatDescriptor With {
                .Key = DRAVOLIOFloatKeys.Toast,
                .DisplayName = "Toast",
                .Category = DRAVOLIOFloatCategory.Toast,
                .DefaultSlot = DRAVOLIOFloatSlot.System,
                .DefaultScope = DRAVOLIOFloatScope.Owner,
                .DefaultLayer = DRAVOLIOFloatLayerLevel.Passive,
                .Capabilities = DRAVOLIOFloatCapabilities.PointerInput,
                .DefaultPresentation = New DRAVOLIOFloatPresentation With {
                    .Placement = DRAVOLIOFloatPlacement.Fullscreen,
                    .Transition = DRAVOLIOFloatTransitionKind.Fade,
                    .CloseTransition = DRAVOLIOFloatTransitionKind.Fade,
                    .DurationMs = 80,
                    .Easing = DRAVOLIOFloatEasing.Standard,
                    .DimBackground = False,
                    .DimOpacity = 0.0F
                },
                .CanQueue = False,
                .CanReplaceSameOwner = False,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' Adds the descriptor only when its key is not yet in the registry, so a default never
        ''' overwrites a descriptor already registered under the same key. A null descriptor throws
        ''' before the registry is touched.
        ''' </summary>
        Private Shared Sub RegisterIfMissing(registry As DRAVOLIOFloatRegistry, descriptor As DRAVOLIOFloatDescriptor)
            If descriptor Is Nothing Then
                Throw New ArgumentNullException(NameOf(descriptor))
            End If

            ' Checking Contains first means this step never calls Register with a key the registry
            ' already reports.
            If Not registry.Contains(descriptor.Key) Then
                registry.Register(descriptor)
            End If
        End Sub

        ''' <summary>
        ''' The message box is the only default with CanQueue set. It is also the only Modal-layer
        ''' default that adds OutsideDismiss on top of ModalBlocking. With CanReplaceSameOwner
        ''' False, its descriptor does not let a second message box for the same owner replace the
        ''' first. Its opening transition combines the Fade and Scale flags, while closing uses Fade
        ''' alone.
        ''' </summary>
        Private Shared Function CreateMessageBoxDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor With {
                .Key = DRAVOLIOFloatKeys.MessageBox,
                .DisplayName = "Message Box",
                .Category = DRAVOLIOFloatCategory.Message,
                .DefaultSlot = DRAVOLIOFloatSlot.MainModal,
                .DefaultScope = DRAVOLIOFloatScope.Owner,
                .DefaultLayer = DRAVOLIOFloatLayerLevel.Modal,
                .Capabilities = DRAVOLIOFloatCapabilities.PointerInput Or
                                DRAVOLIOFloatCapabilities.KeyboardInput Or
                                DRAVOLIOFloatCapabilities.ModalBlocking Or
                                DRAVOLIOFloatCapabilities.OutsideDismiss Or
                                DRAVOLIOFloatCapabilities.EscapeDismiss Or
                                DRAVOLIOFloatCapabilities.OwnsFocus,
                .DefaultPresentation = New DRAVOLIOFloatPresentation With {
                    .Placement = DRAVOLIOFloatPlacement.Center,
                    .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
                    .CloseTransition = DRAVOLIOFloatTransitionKind.Fade,
                    .DurationMs = 180,
                    .Easing = DRAVOLIOFloatEasing.Standard,
                    .DimBackground = True,
                    .DimOpacity = 0.32F
                },
                .CanQueue = True,
                .CanReplaceSameOwner = False,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' The plain panel blocks modally and takes focus, but it has neither EscapeDismiss nor
        ''' OutsideDismiss, so this descriptor grants no dismiss capability. It differs from the
        ''' form panel only by lacking TextInput and EscapeDismiss. Its 0.28 dim is lighter than the
        ''' 0.32 used by the message box, file picker and file explorer.
        ''' </summary>
        Private Shared Function CreatePanelDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor With {
                .Key = DRAVOLIOFloatKeys.Panel,
                .DisplayName = "Panel",
                .Category = DRAVOLIOFloatCategory.Panel,
                .DefaultSlot = DRAVOLIOFloatSlot.MainModal,
                .DefaultScope = DRAVOLIOFloatScope.Owner,
                .DefaultLayer = DRAVOLIOFloatLayerLevel.Modal,
                .Capabilities = DRAVOLIOFloatCapabilities.PointerInput Or
                                DRAVOLIOFloatCapabilities.KeyboardInput Or
                                DRAVOLIOFloatCapabilities.ModalBlocking Or
                                DRAVOLIOFloatCapabilities.OwnsFocus,
                .DefaultPresentation = New DRAVOLIOFloatPresentation With {
                    .Placement = DRAVOLIOFloatPlacement.Center,
                    .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
                    .CloseTransition = DRAVOLIOFloatTransitionKind.Fade,
                    .DurationMs = 180,
                    .Easing = DRAVOLIOFloatEasing.Standard,
                    .DimBackground = True,
                    .DimOpacity = 0.28F
                },
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' Uses the same slot, layer, presentation and replace rules as the panel, with TextInput
        ''' and EscapeDismiss added. That makes its capability set equal to those of the file picker
        ''' and the file explorer.
        ''' </summary>
        Private Shared Function CreateFormPanelDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor With {
                .Key = DRAVOLIOFloatKeys.FormPanel,
                .DisplayName = "Form Panel",
                .Category = DRAVOLIOFloatCategory.Panel,
                .DefaultSlot = DRAVOLIOFloatSlot.MainModal,
                .DefaultScope = DRAVOLIOFloatScope.Owner,
                .DefaultLayer = DRAVOLIOFloatLayerLevel.Modal,
                .Capabilities = DRAVOLIOFloatCapabilities.PointerInput Or
                                DRAVOLIOFloatCapabilities.KeyboardInput Or
                                DRAVOLIOFloatCapabilities.TextInput Or
                                DRAVOLIOFloatCapabilities.ModalBlocking Or
                                DRAVOLIOFloatCapabilities.EscapeDismiss Or
                                DRAVOLIOFloatCapabilities.OwnsFocus,
                .DefaultPresentation = New DRAVOLIOFloatPresentation With {
                    .Placement = DRAVOLIOFloatPlacement.Center,
                    .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
                    .CloseTransition = DRAVOLIOFloatTransitionKind.Fade,
                    .DurationMs = 180,
                    .Easing = DRAVOLIOFloatEasing.Standard,
                    .DimBackground = True,
                    .DimOpacity = 0.28F
                },
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' Matches the file explorer descriptor in every setting except key, display name and
        ''' category (Picker versus Explorer). A change meant for both kinds must therefore be made
        ''' in both factories.
        ''' </summary>
        Private Shared Function CreateFilePickerDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor With {
                .Key = DRAVOLIOFloatKeys.FilePicker,
                .DisplayName = "File Picker",
                .Category = DRAVOLIOFloatCategory.Picker,
                .DefaultSlot = DRAVOLIOFloatSlot.MainModal,
                .DefaultScope = DRAVOLIOFloatScope.Owner,
                .DefaultLayer = DRAVOLIOFloatLayerLevel.Modal,
                .Capabilities = DRAVOLIOFloatCapabilities.PointerInput Or
                                DRAVOLIOFloatCapabilities.KeyboardInput Or
                                DRAVOLIOFloatCapabilities.TextInput Or
                                DRAVOLIOFloatCapabilities.ModalBlocking Or
                                DRAVOLIOFloatCapabilities.EscapeDismiss Or
                                DRAVOLIOFloatCapabilities.OwnsFocus,
                .DefaultPresentation = New DRAVOLIOFloatPresentation With {
                    .Placement = DRAVOLIOFloatPlacement.Center,
                    .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
                    .CloseTransition = DRAVOLIOFloatTransitionKind.Fade,
                    .DurationMs = 180,
                    .Easing = DRAVOLIOFloatEasing.Standard,
                    .DimBackground = True,
                    .DimOpacity = 0.32F
                },
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' Shares the 0.32 dim and the 180 ms Fade plus Scale opening with the message box and the
        ''' file picker. Unlike the message box, it has no OutsideDismiss and does not queue.
        ''' </summary>
        Private Shared Function CreateFileExplorerDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor With {
                .Key = DRAVOLIOFloatKeys.FileExplorer,
                .DisplayName = "File Explorer",
                .Category = DRAVOLIOFloatCategory.Explorer,
                .DefaultSlot = DRAVOLIOFloatSlot.MainModal,
                .DefaultScope = DRAVOLIOFloatScope.Owner,
                .DefaultLayer = DRAVOLIOFloatLayerLevel.Modal,
                .Capabilities = DRAVOLIOFloatCapabilities.PointerInput Or
                                DRAVOLIOFloatCapabilities.KeyboardInput Or
                                DRAVOLIOFloatCapabilities.TextInput Or
                                DRAVOLIOFloatCapabilities.ModalBlocking Or
                                DRAVOLIOFloatCapabilities.EscapeDismiss Or
                                DRAVOLIOFloatCapabilities.OwnsFocus,
                .DefaultPresentation = New DRAVOLIOFloatPresentation With {
                    .Placement = DRAVOLIOFloatPlacement.Center,
                    .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
                    .CloseTransition = DRAVOLIOFloatTransitionKind.Fade,
                    .DurationMs = 180,
                    .Easing = DRAVOLIOFloatEasing.Standard,
                    .DimBackground = True,
                    .DimOpacity = 0.32F
                },
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' The only default whose DefaultScope is ParentFloat rather than Owner, and the only one
        ''' placed AnchorBelow; the other two menus use Fullscreen placement. Like every
        ''' Interactive-layer default, it has no ModalBlocking and no dimming, opens in 120 ms, and
        ''' allows both outside-click and Escape dismissal.
        ''' </summary>
        Private Shared Function CreateFileExplorerViewModeMenuDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor With {
                .Key = DRAVOLIOFloatKeys.FileExplorerViewModeMenu,
                .DisplayName = "File Explorer View Mode Menu",
                .Category = DRAVOLIOFloatCategory.Menu,
                .DefaultSlot = DRAVOLIOFloatSlot.Popup,
                .DefaultScope = DRAVOLIOFloatScope.ParentFloat,
                .DefaultLayer = DRAVOLIOFloatLayerLevel.Interactive,
                .Capabilities = DRAVOLIOFloatCapabilities.PointerInput Or
                                DRAVOLIOFloatCapabilities.KeyboardInput Or
                                DRAVOLIOFloatCapabilities.OutsideDismiss Or
                                DRAVOLIOFloatCapabilities.EscapeDismiss Or
                                DRAVOLIOFloatCapabilities.OwnsFocus,
                .DefaultPresentation = New DRAVOLIOFloatPresentation With {
                    .Placement = DRAVOLIOFloatPlacement.AnchorBelow,
                    .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
                    .CloseTransition = DRAVOLIOFloatTransitionKind.Fade,
                    .DurationMs = 120,
                    .Easing = DRAVOLIOFloatEasing.Standard,
                    .DimBackground = False,
                    .DimOpacity = 0.0F
                },
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' The drop-down and context menu descriptors are identical in every field except Key and
        ''' DisplayName, so only the key separates their registrations.
        ''' </summary>
        Private Shared Function CreateDropDownMenuDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor With {
                .Key = DRAVOLIOFloatKeys.DropDownMenu,
                .DisplayName = "Drop Down Menu",
                .Category = DRAVOLIOFloatCategory.Menu,
                .DefaultSlot = DRAVOLIOFloatSlot.Popup,
                .DefaultScope = DRAVOLIOFloatScope.Owner,
                .DefaultLayer = DRAVOLIOFloatLayerLevel.Interactive,
                .Capabilities = DRAVOLIOFloatCapabilities.PointerInput Or
                                DRAVOLIOFloatCapabilities.KeyboardInput Or
                                DRAVOLIOFloatCapabilities.OutsideDismiss Or
                                DRAVOLIOFloatCapabilities.EscapeDismiss Or
                                DRAVOLIOFloatCapabilities.OwnsFocus,
                .DefaultPresentation = New DRAVOLIOFloatPresentation With {
                    .Placement = DRAVOLIOFloatPlacement.Fullscreen,
                    .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
                    .CloseTransition = DRAVOLIOFloatTransitionKind.Fade,
                    .DurationMs = 120,
                    .Easing = DRAVOLIOFloatEasing.Standard,
                    .DimBackground = False,
                    .DimOpacity = 0.0F
                },
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' The context menu takes focus, unlike the tooltip and the toast. DRAVOLIOFloatFocusManager
        ''' will hold the previous focus token while this menu is open.
        ''' </summary>
        Private Shared Function CreateContextMenuDescriptor() As DRAVOLIOFloatDescriptor
            ' Sits in the Popup slot on the Interactive layer. Unlike the Modal defaults it sets
            ' no ModalBlocking, so its descriptor does not ask for the owner to be blocked while
            ' it is open.
            Return New DRAVOLIOFloatDescriptor With {
                .Key = DRAVOLIOFloatKeys.ContextMenu,
                .DisplayName = "Context Menu",
                .Category = DRAVOLIOFloatCategory.Menu,
                .DefaultSlot = DRAVOLIOFloatSlot.Popup,
                .DefaultScope = DRAVOLIOFloatScope.Owner,
                .DefaultLayer = DRAVOLIOFloatLayerLevel.Interactive,
                .Capabilities = DRAVOLIOFloatCapabilities.PointerInput Or
                                DRAVOLIOFloatCapabilities.KeyboardInput Or
                                DRAVOLIOFloatCapabilities.OutsideDismiss Or
                                DRAVOLIOFloatCapabilities.EscapeDismiss Or
                                DRAVOLIOFloatCapabilities.OwnsFocus,
                .DefaultPresentation = New DRAVOLIOFloatPresentation With {
                    .Placement = DRAVOLIOFloatPlacement.Fullscreen,
                    .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
                    .CloseTransition = DRAVOLIOFloatTransitionKind.Fade,
                    .DurationMs = 120,
                    .Easing = DRAVOLIOFloatEasing.Standard,
                    .DimBackground = False,
                    .DimOpacity = 0.0F
                },
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' Capabilities None means the tooltip asks for no input of any kind, and without
        ''' OwnsFocus, CaptureForOpening returns before touching focus state. It is the only default
        ''' in the Tooltip slot and in the Passive category. With CanReplaceSameOwner True, a new
        ''' tooltip for the same owner is allowed to replace the one shown.
        ''' </summary>
        Private Shared Function CreateTooltipDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor With {
                .Key = DRAVOLIOFloatKeys.Tooltip,
                .DisplayName = "Tooltip",
                .Category = DRAVOLIOFloatCategory.Passive,
                .DefaultSlot = DRAVOLIOFloatSlot.Tooltip,
                .DefaultScope = DRAVOLIOFloatScope.Owner,
                .DefaultLayer = DRAVOLIOFloatLayerLevel.Passive,
                .Capabilities = DRAVOLIOFloatCapabilities.None,
                .DefaultPresentation = New DRAVOLIOFloatPresentation With {
                    .Placement = DRAVOLIOFloatPlacement.Fullscreen,
                    .Transition = DRAVOLIOFloatTransitionKind.Fade,
                    .CloseTransition = DRAVOLIOFloatTransitionKind.Fade,
                    .DurationMs = 80,
                    .Easing = DRAVOLIOFloatEasing.Standard,
                    .DimBackground = False,
                    .DimOpacity = 0.0F
                },
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function
        ''' <summary>
        ''' Docked to the bottom edge. The centred modals close with Fade alone, but this sheet uses
        ''' Fade plus SlideFromBottom for both opening and closing. Its capabilities match the plain
        ''' panel's, so it has no dismiss capability of its own.
        ''' </summary>
        Private Shared Function CreateBottomSheetDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor With {
            .Key = DRAVOLIOFloatKeys.BottomSheet,
            .DisplayName = "Bottom Sheet",
            .Category = DRAVOLIOFloatCategory.Panel,
            .DefaultSlot = DRAVOLIOFloatSlot.MainModal,
            .DefaultScope = DRAVOLIOFloatScope.Owner,
            .DefaultLayer = DRAVOLIOFloatLayerLevel.Modal,
            .Capabilities = DRAVOLIOFloatCapabilities.PointerInput Or
                            DRAVOLIOFloatCapabilities.KeyboardInput Or
                            DRAVOLIOFloatCapabilities.ModalBlocking Or
                            DRAVOLIOFloatCapabilities.OwnsFocus,
            .DefaultPresentation = New DRAVOLIOFloatPresentation With {
                .Placement = DRAVOLIOFloatPlacement.DockBottom,
                .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.SlideFromBottom,
                .CloseTransition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.SlideFromBottom,
                .DurationMs = 180,
                .Easing = DRAVOLIOFloatEasing.Standard,
                .DimBackground = True,
                .DimOpacity = 0.28F
            },
            .CanQueue = False,
            .CanReplaceSameOwner = True,
            .RequiresOwnerKey = True
        }
        End Function

        ''' <summary>
        ''' The right-edge counterpart of the bottom sheet, with the same capabilities, 0.28 dim and
        ''' 180 ms timing. It docks right and slides from the right on both open and close.
        ''' </summary>
        Private Shared Function CreateSidePanelDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor With {
            .Key = DRAVOLIOFloatKeys.SidePanel,
            .DisplayName = "Side Panel",
            .Category = DRAVOLIOFloatCategory.Panel,
            .DefaultSlot = DRAVOLIOFloatSlot.MainModal,
            .DefaultScope = DRAVOLIOFloatScope.Owner,
            .DefaultLayer = DRAVOLIOFloatLayerLevel.Modal,
            .Capabilities = DRAVOLIOFloatCapabilities.PointerInput Or
                            DRAVOLIOFloatCapabilities.KeyboardInput Or
                            DRAVOLIOFloatCapabilities.ModalBlocking Or
                            DRAVOLIOFloatCapabilities.OwnsFocus,
            .DefaultPresentation = New DRAVOLIOFloatPresentation With {
                .Placement = DRAVOLIOFloatPlacement.DockRight,
                .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.SlideFromRight,
                .CloseTransition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.SlideFromRight,
                .DurationMs = 180,
                .Easing = DRAVOLIOFloatEasing.Standard,
                .DimBackground = True,
                .DimOpacity = 0.28F
            },
            .CanQueue = False,
            .CanReplaceSameOwner = True,
            .RequiresOwnerKey = True
        }
        End Function

    End Class
End Namespace
