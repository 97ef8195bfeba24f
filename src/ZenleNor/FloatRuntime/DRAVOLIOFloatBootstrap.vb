' Registers the built-in float descriptors into a DRAVOLIOFloatRegistry. Each descriptor comes
' from its own factory method, which fixes its defaults: slot, scope, layer, input capabilities,
' presentation profile, queueing and same-owner replacement. RegisterDefaultFloats calls
' RegisterIfMissing once per descriptor, in a fixed order. A descriptor is added only when its key
' is absent, so an entry registered earlier under the same key is kept, and calling the method
' again adds nothing. Across the fifteen descriptors, all require an owner key, only MessageBox
' can queue, and only MessageBox and Toast refuse replacement for the same owner.
Imports SkiaSharp

Namespace ZenleNor.FloatRuntime
    ''' <summary>
    ''' Holds only shared members, and its only constructor is private, so code outside the class
    ''' cannot create an instance.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatBootstrap
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The registry check runs before any descriptor is created, so a null registry throws
        ''' ArgumentNullException and leaves nothing half-registered.
        ''' </summary>
        Friend Shared Sub RegisterDefaultFloats(registry As DRAVOLIOFloatRegistry)
            If registry Is Nothing Then
                Throw New ArgumentNullException(NameOf(registry))
            End If

            ' Each factory builds a new descriptor before RegisterIfMissing looks at the key. A
            ' descriptor is therefore created on every call, even when the registry already holds
            ' that key and the new object is dropped.
            RegisterIfMissing(registry, CreateMessageBoxDescriptor())
            RegisterIfMissing(registry, CreatePanelDescriptor())
            RegisterIfMissing(registry, CreateFilePickerDescriptor())
            RegisterIfMissing(registry, CreateFileExplorerDescriptor())
            RegisterIfMissing(registry, CreateFileExplorerViewModeMenuDescriptor())
            RegisterIfMissing(registry, CreateDropDownMenuDescriptor())
            RegisterIfMissing(registry, CreateDropDownListDescriptor())
            RegisterIfMissing(registry, CreateDatePickerCalendarDescriptor())
            RegisterIfMissing(registry, CreateTimePickerClockDescriptor())
            RegisterIfMissing(registry, CreateContextMenuDescriptor())
            RegisterIfMissing(registry, CreateTooltipDescriptor())
            RegisterIfMissing(registry, CreatePopoverDescriptor())
            RegisterIfMissing(registry, CreateDrawerDescriptor())
            RegisterIfMissing(registry, CreateToastDescriptor())
            RegisterIfMissing(registry, CreateProgressDescriptor())
        End Sub

        ''' <summary>
        ''' Progress takes no input at all. Unlike Toast, it allows replacement for the same owner.
        ''' It has a slot of its own, so it and the toast layer in the System slot show together.
        ''' </summary>
        Private Shared Function CreateProgressDescriptor() As DRAVOLIOFloatDescriptor
            ' Progress and Tooltip are the two descriptors with Capabilities None. Progress and
            ' Toast are the only two in the System category; Progress sits in the Adorner slot and
            ' Toast in the System slot.
            Return New DRAVOLIOFloatDescriptor() With {
                .Key = DRAVOLIOFloatKeys.Progress,
                .DisplayName = "Progress",
                .Category = DRAVOLIOFloatCategory.System,
                .DefaultSlot = DRAVOLIOFloatSlot.Adorner,
                .DefaultScope = DRAVOLIOFloatScope.Owner,
                .DefaultLayer = DRAVOLIOFloatLayerLevel.Passive,
                .Capabilities = DRAVOLIOFloatCapabilities.None,
                .DefaultPresentation = DRAVOLIOFloatPresentationProfiles.Progress(),
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' Toast is the only descriptor in the System slot and the only one in the Toast category.
        ''' It takes pointer input but no keyboard input. Like MessageBox it sets
        ''' CanReplaceSameOwner to False, but unlike MessageBox it also sets CanQueue to False.
        ''' </summary>
        Private Shared Function CreateToastDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor() With {
                .Key = DRAVOLIOFloatKeys.Toast,
                .DisplayName = "Toast",
                .Category = DRAVOLIOFloatCategory.Toast,
                .DefaultSlot = DRAVOLIOFloatSlot.System,
                .DefaultScope = DRAVOLIOFloatScope.Owner,
                .DefaultLayer = DRAVOLIOFloatLayerLevel.Passive,
                .Capabilities = DRAVOLIOFloatCapabilities.PointerInput,
                .DefaultPresentation = DRAVOLIOFloatPresentationProfiles.Toast(),
                .CanQueue = False,
                .CanReplaceSameOwner = False,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' Throws on a null descriptor, although none of the factories here returns Nothing. The
        ''' registry is not checked again here because RegisterDefaultFloats checked it before any
        ''' call.
        ''' </summary>
        Private Shared Sub RegisterIfMissing(registry As DRAVOLIOFloatRegistry, descriptor As DRAVOLIOFloatDescriptor)
            If descriptor Is Nothing Then
                Throw New ArgumentNullException(NameOf(descriptor))
            End If

            ' This key test lets a caller register a customised descriptor under a built-in key
            ' before bootstrap; that earlier entry wins and the default one is skipped.
            If Not registry.Contains(descriptor.Key) Then
                registry.Register(descriptor)
            End If
        End Sub

        ''' <summary>
        ''' This is the only descriptor with CanQueue set to True; every other descriptor sets it to
        ''' False. Its capabilities combine modal blocking with outside dismissal, escape dismissal
        ''' and focus ownership, but not text input. Replacement for the same owner is refused.
        ''' </summary>
        Private Shared Function CreateMessageBoxDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor() With {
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
                .DefaultPresentation = DRAVOLIOFloatPresentationProfiles.Modal(0.32F),
                .CanQueue = True,
                .CanReplaceSameOwner = False,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' Panel is modal like MessageBox but lists neither OutsideDismiss nor EscapeDismiss, so it
        ''' carries no dismissal capability. It passes 0.28F to Modal, where MessageBox, FilePicker
        ''' and FileExplorer pass 0.32F.
        ''' </summary>
        Private Shared Function CreatePanelDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor() With {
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
                .DefaultPresentation = DRAVOLIOFloatPresentationProfiles.Modal(0.28F),
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' Adds TextInput and keeps EscapeDismiss, but leaves out OutsideDismiss, so of the two
        ''' dismissal flags only escape is set.
        ''' </summary>
        Private Shared Function CreateFilePickerDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor() With {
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
                .DefaultPresentation = DRAVOLIOFloatPresentationProfiles.Modal(0.32F),
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' Has the same slot, scope, layer, capabilities, presentation and flags as FilePicker.
        ''' Only Key, DisplayName and Category (Explorer rather than Picker) differ.
        ''' </summary>
        Private Shared Function CreateFileExplorerDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor() With {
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
                .DefaultPresentation = DRAVOLIOFloatPresentationProfiles.Modal(0.32F),
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' This is the only descriptor whose DefaultScope is ParentFloat rather than Owner. Apart
        ''' from that scope, its key and its display name, it matches DropDownMenu field for field,
        ''' including the AnchoredDropDownMenu presentation.
        ''' </summary>
        Private Shared Function CreateFileExplorerViewModeMenuDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor() With {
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
                .DefaultPresentation = DRAVOLIOFloatPresentationProfiles.AnchoredDropDownMenu(),
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' ContextMenu and DatePickerCalendar have the same five capabilities as this menu. The
        ''' three differ in presentation: AnchoredDropDownMenu here, AnchoredContextMenu and
        ''' DropDownList there.
        ''' </summary>
        Private Shared Function CreateDropDownMenuDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor() With {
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
                .DefaultPresentation = DRAVOLIOFloatPresentationProfiles.AnchoredDropDownMenu(),
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' Takes only pointer input and outside dismissal. It has no KeyboardInput, EscapeDismiss
        ''' or OwnsFocus flag, so it is the narrowest of the interactive Popup-slot descriptors.
        ''' </summary>
        Private Shared Function CreateDropDownListDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor() With {
                .Key = DRAVOLIOFloatKeys.DropDownList,
                .DisplayName = "Drop Down List",
                .Category = DRAVOLIOFloatCategory.Menu,
                .DefaultSlot = DRAVOLIOFloatSlot.Popup,
                .DefaultScope = DRAVOLIOFloatScope.Owner,
                .DefaultLayer = DRAVOLIOFloatLayerLevel.Interactive,
                .Capabilities = DRAVOLIOFloatCapabilities.PointerInput Or
                                DRAVOLIOFloatCapabilities.OutsideDismiss,
                .DefaultPresentation = DRAVOLIOFloatPresentationProfiles.DropDownList(),
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' Shares the DropDownList presentation but adds keyboard input, escape dismissal and focus
        ''' ownership, which DropDownList lacks.
        ''' </summary>
        Private Shared Function CreateDatePickerCalendarDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor() With {
                .Key = DRAVOLIOFloatKeys.DatePickerCalendar,
                .DisplayName = "Date Picker Calendar",
                .Category = DRAVOLIOFloatCategory.Picker,
                .DefaultSlot = DRAVOLIOFloatSlot.Popup,
                .DefaultScope = DRAVOLIOFloatScope.Owner,
                .DefaultLayer = DRAVOLIOFloatLayerLevel.Interactive,
                .Capabilities = DRAVOLIOFloatCapabilities.PointerInput Or
                                DRAVOLIOFloatCapabilities.KeyboardInput Or
                                DRAVOLIOFloatCapabilities.OutsideDismiss Or
                                DRAVOLIOFloatCapabilities.EscapeDismiss Or
                                DRAVOLIOFloatCapabilities.OwnsFocus,
                .DefaultPresentation = DRAVOLIOFloatPresentationProfiles.DropDownList(),
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' Equals DatePickerCalendar's capability set plus TextInput. That makes it the only
        ''' Popup-slot descriptor that accepts text input.
        ''' </summary>
        Private Shared Function CreateTimePickerClockDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor() With {
                .Key = DRAVOLIOFloatKeys.TimePickerClock,
                .DisplayName = "Time Picker Clock",
                .Category = DRAVOLIOFloatCategory.Picker,
                .DefaultSlot = DRAVOLIOFloatSlot.Popup,
                .DefaultScope = DRAVOLIOFloatScope.Owner,
                .DefaultLayer = DRAVOLIOFloatLayerLevel.Interactive,
                .Capabilities = DRAVOLIOFloatCapabilities.PointerInput Or
                                DRAVOLIOFloatCapabilities.KeyboardInput Or
                                DRAVOLIOFloatCapabilities.TextInput Or
                                DRAVOLIOFloatCapabilities.OutsideDismiss Or
                                DRAVOLIOFloatCapabilities.EscapeDismiss Or
                                DRAVOLIOFloatCapabilities.OwnsFocus,
                .DefaultPresentation = DRAVOLIOFloatPresentationProfiles.DropDownList(),
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' The only descriptor that uses the AnchoredContextMenu presentation.
        ''' </summary>
        Private Shared Function CreateContextMenuDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor() With {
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
                .DefaultPresentation = DRAVOLIOFloatPresentationProfiles.AnchoredContextMenu(),
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' The popover shares the DropDownList presentation. Its content decides outside and
        ''' escape dismissal through its input policy.
        ''' </summary>
        Private Shared Function CreatePopoverDescriptor() As DRAVOLIOFloatDescriptor
            ' Popover is the only descriptor in the Popup category. Unlike the menu and picker
            ' popups, it has no OwnsFocus flag.
            Return New DRAVOLIOFloatDescriptor() With {
                .Key = DRAVOLIOFloatKeys.Popover,
                .DisplayName = "Popover",
                .Category = DRAVOLIOFloatCategory.Popup,
                .DefaultSlot = DRAVOLIOFloatSlot.Popup,
                .DefaultScope = DRAVOLIOFloatScope.Owner,
                .DefaultLayer = DRAVOLIOFloatLayerLevel.Interactive,
                .Capabilities = DRAVOLIOFloatCapabilities.PointerInput Or
                                DRAVOLIOFloatCapabilities.KeyboardInput Or
                                DRAVOLIOFloatCapabilities.OutsideDismiss Or
                                DRAVOLIOFloatCapabilities.EscapeDismiss,
                .DefaultPresentation = DRAVOLIOFloatPresentationProfiles.DropDownList(),
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' Has the same capability set as MessageBox, but sets CanQueue to False and
        ''' CanReplaceSameOwner to True. It is the only descriptor that uses the Drawer
        ''' presentation, docked right.
        ''' </summary>
        Private Shared Function CreateDrawerDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor() With {
                .Key = DRAVOLIOFloatKeys.Drawer,
                .DisplayName = "Drawer",
                .Category = DRAVOLIOFloatCategory.Panel,
                .DefaultSlot = DRAVOLIOFloatSlot.MainModal,
                .DefaultScope = DRAVOLIOFloatScope.Owner,
                .DefaultLayer = DRAVOLIOFloatLayerLevel.Modal,
                .Capabilities = DRAVOLIOFloatCapabilities.PointerInput Or
                                DRAVOLIOFloatCapabilities.KeyboardInput Or
                                DRAVOLIOFloatCapabilities.ModalBlocking Or
                                DRAVOLIOFloatCapabilities.OutsideDismiss Or
                                DRAVOLIOFloatCapabilities.EscapeDismiss Or
                                DRAVOLIOFloatCapabilities.OwnsFocus,
                .DefaultPresentation = DRAVOLIOFloatPresentationProfiles.Drawer(DRAVOLIOFloatPlacement.DockRight),
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function

        ''' <summary>
        ''' Takes no input, has its own Tooltip slot and uses the Passive layer. A second tooltip
        ''' for the same owner may replace the first, since CanReplaceSameOwner is True.
        ''' </summary>
        Private Shared Function CreateTooltipDescriptor() As DRAVOLIOFloatDescriptor
            Return New DRAVOLIOFloatDescriptor() With {
                .Key = DRAVOLIOFloatKeys.Tooltip,
                .DisplayName = "Tooltip",
                .Category = DRAVOLIOFloatCategory.Passive,
                .DefaultSlot = DRAVOLIOFloatSlot.Tooltip,
                .DefaultScope = DRAVOLIOFloatScope.Owner,
                .DefaultLayer = DRAVOLIOFloatLayerLevel.Passive,
                .Capabilities = DRAVOLIOFloatCapabilities.None,
                .DefaultPresentation = DRAVOLIOFloatPresentationProfiles.Tooltip(),
                .CanQueue = False,
                .CanReplaceSameOwner = True,
                .RequiresOwnerKey = True
            }
        End Function
    End Class
End Namespace
