' Two registration providers each hand back a fixed list of component descriptors through
' IMASComponentRegistrationProvider.GetComponents. Every descriptor comes from the generic
' DRAVOLIOComponentDescriptor.Create, which pairs a contract or control type with fifteen
' positional values: category, surface family, material, MelneZa role, shadow, radius, surface,
' color, state, control kind, typography, overlay, float, input and focus roles. Neither class
' holds fields, and each call builds a new list, so nothing is shared between calls or between the
' two providers.
Imports System.Collections.Generic
Imports ZenleNor.Architecture

Namespace ZenleNor.Components
    ''' <summary>
    ''' Registers eleven floating surfaces, all in the FloatContent category and all with
    ''' SurfaceFamily radius, TextBody color and no overlay role; the remaining arguments are what
    ''' separates menus, dialogs, passive hints and pickers.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentFloatRuntimeArchitectureProvider
        Implements IMASComponentRegistrationProvider

        ''' <summary>
        ''' Arguments to Create are positional, so a new entry must follow the same fifteen-slot
        ''' order as the ones below; entries land in the returned sequence in the order they are
        ''' added here.
        ''' </summary>
        Public Function GetComponents() As IEnumerable(Of DRAVOLIOComponentDescriptor) Implements IMASComponentRegistrationProvider.GetComponents
            ' The list starts out holding the drop-down menu. It is one of only two floating
            ' entries that fill the control-kind slot, the tenth argument, with a ControlKind
            ' value; the other is the drop-down list at the end.
            Dim components As New List(Of DRAVOLIOComponentDescriptor) From {
                DRAVOLIOComponentDescriptor.Create(Of DRAVOLIODropDownMenuFloatContract)(
                    DRAVOLIOComponentCategory.FloatContent,
                    Values.CommonEnums.SurfaceFamily.DropDownMenu,
                    DRAVOLIOMaterialRole.Popup,
                    MelneZaRole.Menu,
                    DRAVOLIOShadowRole.Popup,
                    DRAVOLIORadiusRole.SurfaceFamily,
                    ZenleNorSurfaceRole.Menu,
                    ZenleNorColorRole.TextBody,
                    ZenleNorStateRole.Interactive,
                    Values.CommonEnums.ControlKind.DropDownMenu,
                    DRAVOLIOTypographyRole.Menu,
                    DRAVOLIOOverlayRole.None,
                    DRAVOLIOFloatRole.Menu,
                    DRAVOLIOInputRole.PointerAndKeyboard,
                    DRAVOLIOFocusRole.FocusScope)
            }

            ' Same arguments as the drop-down menu except for the ContextMenu surface family and
            ' Nothing in the control-kind slot.
            components.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOContextMenuFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                Values.CommonEnums.SurfaceFamily.ContextMenu,
                DRAVOLIOMaterialRole.Popup,
                MelneZaRole.Menu,
                DRAVOLIOShadowRole.Popup,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Menu,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Nothing, DRAVOLIOTypographyRole.Menu, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.Menu, DRAVOLIOInputRole.PointerAndKeyboard, DRAVOLIOFocusRole.FocusScope))
            ' The dialog-style pattern: PanelShell surface family, Dialog material, shadow and
            ' surface, Floating MelneZa role and ModalFocusScope, which sets it apart from the
            ' menus' plain FocusScope.
            components.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOMessageBoxFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                Values.CommonEnums.SurfaceFamily.PanelShell,
                DRAVOLIOMaterialRole.Dialog,
                MelneZaRole.Floating,
                DRAVOLIOShadowRole.Dialog,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Dialog,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Nothing, DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.Dialog, DRAVOLIOInputRole.PointerAndKeyboard, DRAVOLIOFocusRole.ModalFocusScope))
            ' The toast is marked Interactive in its state role, yet it takes pointer input only
            ' and is NotFocusable, so it never joins keyboard focus. The tooltip below differs by
            ' being Passive in both state and input.
            components.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOToastFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                Values.CommonEnums.SurfaceFamily.Toast,
                DRAVOLIOMaterialRole.Toast,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.Toast,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Toast,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Nothing, DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.Toast, DRAVOLIOInputRole.PointerOnly, DRAVOLIOFocusRole.NotFocusable))
            ' The most passive entry: Passive MelneZa, state and input roles, NotFocusable, and
            ' Caption typography rather than Body or Menu.
            components.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOTooltipFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                Values.CommonEnums.SurfaceFamily.Tooltip,
                DRAVOLIOMaterialRole.Tooltip,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.Tooltip,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Tooltip,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Passive,
                Nothing, DRAVOLIOTypographyRole.Caption, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.Tooltip, DRAVOLIOInputRole.Passive, DRAVOLIOFocusRole.NotFocusable))
            ' The popover reuses the tooltip's surface family, material, shadow and surface role.
            ' It differs in Floating MelneZa role, Interactive state, the Popup float role,
            ' pointer-and-keyboard input and FocusScope, so unlike a tooltip it can take focus.
            components.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOPopoverFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                Values.CommonEnums.SurfaceFamily.Tooltip,
                DRAVOLIOMaterialRole.Tooltip,
                MelneZaRole.Floating,
                DRAVOLIOShadowRole.Tooltip,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Tooltip,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Nothing, DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.Popup, DRAVOLIOInputRole.PointerAndKeyboard, DRAVOLIOFocusRole.FocusScope))
            ' Every argument matches the message box entry; only the contract type separates the
            ' two registrations.
            components.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIODrawerFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                Values.CommonEnums.SurfaceFamily.PanelShell,
                DRAVOLIOMaterialRole.Dialog,
                MelneZaRole.Floating,
                DRAVOLIOShadowRole.Dialog,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Dialog,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Nothing, DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.Dialog, DRAVOLIOInputRole.PointerAndKeyboard, DRAVOLIOFocusRole.ModalFocusScope))
            ' The file explorer keeps the dialog material, shadow and surface and ModalFocusScope.
            ' It adds the Composite MelneZa role, the Explorer float role and RoutedContainer
            ' input instead of direct pointer-and-keyboard input.
            components.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOFileExplorerFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                Values.CommonEnums.SurfaceFamily.PanelShell,
                DRAVOLIOMaterialRole.Dialog,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Dialog,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Dialog,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Nothing, DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.Explorer, DRAVOLIOInputRole.RoutedContainer, DRAVOLIOFocusRole.ModalFocusScope))
            ' The contract type is qualified through FloatRuntime. Apart from that, its values
            ' match the context menu's except that the surface family is DropDownMenu.
            components.Add(DRAVOLIOComponentDescriptor.Create(Of FloatRuntime.DRAVOLIOFileExplorerViewModeMenuFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                Values.CommonEnums.SurfaceFamily.DropDownMenu,
                DRAVOLIOMaterialRole.Popup,
                MelneZaRole.Menu,
                DRAVOLIOShadowRole.Popup,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Menu,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Nothing, DRAVOLIOTypographyRole.Menu, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.Menu, DRAVOLIOInputRole.PointerAndKeyboard, DRAVOLIOFocusRole.FocusScope))
            ' Matches the file explorer entry except for the Picker float role.
            components.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOFilePickerFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                Values.CommonEnums.SurfaceFamily.PanelShell,
                DRAVOLIOMaterialRole.Dialog,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Dialog,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Dialog,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Nothing, DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.Picker, DRAVOLIOInputRole.RoutedContainer, DRAVOLIOFocusRole.ModalFocusScope))
            ' The drop-down list is qualified through ListPopup and is the only entry with the
            ' DropDown surface family, the Selectable MelneZa role and the Popup surface role. It
            ' takes pointer input only and is NotFocusable, even though its state role is
            ' Interactive.
            components.Add(DRAVOLIOComponentDescriptor.Create(Of ListPopup.DRAVOLIODropDownListFloatContract)(
                DRAVOLIOComponentCategory.FloatContent,
                Values.CommonEnums.SurfaceFamily.DropDown,
                DRAVOLIOMaterialRole.Popup,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Popup,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Popup,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.DropDownListOverlay,
                DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.Menu, DRAVOLIOInputRole.PointerOnly, DRAVOLIOFocusRole.NotFocusable))

            ' The concrete List goes out typed as IEnumerable; since it is created fresh on every
            ' call, each caller gets its own copy of the eleven entries.
            Return components
        End Function

    End Class

    ''' <summary>
    ''' Registers six text-entry controls under the Control category. All six share Input surface
    ''' family, material, MelneZa and surface roles, Control shadow, Border color, Editable state,
    ''' Body typography, no float role, TextInput input and Focusable focus.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentTextInputArchitectureProvider
        Implements IMASComponentRegistrationProvider

        ''' <summary>
        ''' Unlike the float provider, this one builds and returns its list in a single expression,
        ''' with no intermediate variable.
        ''' </summary>
        Public Function GetComponents() As IEnumerable(Of DRAVOLIOComponentDescriptor) Implements IMASComponentRegistrationProvider.GetComponents
            ' Within this initializer the only arguments that change from row to row are the type
            ' parameter and the ControlKind value, which runs NumericInput, PasswordBox,
            ' PathTextBox, SearchBox, MultilineTextBox and TextBox. A new text control can copy
            ' any row and change just those two.
            Return New List(Of DRAVOLIOComponentDescriptor) From {
                DRAVOLIOComponentDescriptor.Create(Of DRAVOLIONumericTextBox)(DRAVOLIOComponentCategory.Control, Values.CommonEnums.SurfaceFamily.Input, DRAVOLIOMaterialRole.Input, MelneZaRole.Input, DRAVOLIOShadowRole.Control, DRAVOLIORadiusRole.SurfaceFamily, ZenleNorSurfaceRole.Input, ZenleNorColorRole.Border, ZenleNorStateRole.Editable, Values.CommonEnums.ControlKind.NumericInput, DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.None, DRAVOLIOInputRole.TextInput, DRAVOLIOFocusRole.Focusable),
                DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOPasswordTextBox)(DRAVOLIOComponentCategory.Control, Values.CommonEnums.SurfaceFamily.Input, DRAVOLIOMaterialRole.Input, MelneZaRole.Input, DRAVOLIOShadowRole.Control, DRAVOLIORadiusRole.SurfaceFamily, ZenleNorSurfaceRole.Input, ZenleNorColorRole.Border, ZenleNorStateRole.Editable, Values.CommonEnums.ControlKind.PasswordBox, DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.None, DRAVOLIOInputRole.TextInput, DRAVOLIOFocusRole.Focusable),
                DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOPathTextBox)(DRAVOLIOComponentCategory.Control, Values.CommonEnums.SurfaceFamily.Input, DRAVOLIOMaterialRole.Input, MelneZaRole.Input, DRAVOLIOShadowRole.Control, DRAVOLIORadiusRole.SurfaceFamily, ZenleNorSurfaceRole.Input, ZenleNorColorRole.Border, ZenleNorStateRole.Editable, Values.CommonEnums.ControlKind.PathTextBox, DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.None, DRAVOLIOInputRole.TextInput, DRAVOLIOFocusRole.Focusable),
                DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOSearchTextBox)(DRAVOLIOComponentCategory.Control, Values.CommonEnums.SurfaceFamily.Input, DRAVOLIOMaterialRole.Input, MelneZaRole.Input, DRAVOLIOShadowRole.Control, DRAVOLIORadiusRole.SurfaceFamily, ZenleNorSurfaceRole.Input, ZenleNorColorRole.Border, ZenleNorStateRole.Editable, Values.CommonEnums.ControlKind.SearchBox, DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.None, DRAVOLIOInputRole.TextInput, DRAVOLIOFocusRole.Focusable),
                DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOMultilineTextBox)(DRAVOLIOComponentCategory.Control, Values.CommonEnums.SurfaceFamily.Input, DRAVOLIOMaterialRole.Input, MelneZaRole.Input, DRAVOLIOShadowRole.Control, DRAVOLIORadiusRole.SurfaceFamily, ZenleNorSurfaceRole.Input, ZenleNorColorRole.Border, ZenleNorStateRole.Editable, Values.CommonEnums.ControlKind.MultilineTextBox, DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.None, DRAVOLIOInputRole.TextInput, DRAVOLIOFocusRole.Focusable),
                DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOTextBox)(DRAVOLIOComponentCategory.Control, Values.CommonEnums.SurfaceFamily.Input, DRAVOLIOMaterialRole.Input, MelneZaRole.Input, DRAVOLIOShadowRole.Control, DRAVOLIORadiusRole.SurfaceFamily, ZenleNorSurfaceRole.Input, ZenleNorColorRole.Border, ZenleNorStateRole.Editable, Values.CommonEnums.ControlKind.TextBox, DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.None, DRAVOLIOInputRole.TextInput, DRAVOLIOFocusRole.Focusable)}
        End Function

    End Class
End Namespace
