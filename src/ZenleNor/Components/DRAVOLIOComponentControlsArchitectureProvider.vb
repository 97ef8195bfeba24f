' Builds this provider's catalogue of control descriptors, one per registered type, each made by
' DRAVOLIOComponentDescriptor.Create(Of T) with fifteen positional role arguments. GetComponents
' is the only public member. It creates a list, passes it in turn to seven private shared Register
' methods that append their group's entries, and returns that same list, so no state lasts beyond
' a call. Every call passes its arguments in one order: category, surface family, material,
' MelneZaRole, shadow, radius, surface, color, state, control kind, typography, overlay, float,
' input and focus. Entries in the Control category name a ControlKind, and the content categories
' pass Nothing in that slot.
Imports ZenleNor.Architecture

Namespace ZenleNor.Components

    ''' <summary>
    ''' Registers all Controls-level platform components.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentControlsArchitectureProvider
        Implements IMASComponentRegistrationProvider

        ''' <summary>
        ''' Input and focus come in fixed pairs throughout: PointerAndKeyboard with Focusable,
        ''' PointerOnly and Passive with NotFocusable, RoutedContainer with FocusScope
        ''' (ModalFocusScope for the float host), and None with None. Nothing in this class enforces
        ''' the pairing. Changing one of these two slots without the other gives a combination no
        ''' other entry uses.
        ''' </summary>
        Public Function GetComponents() As IEnumerable(Of DRAVOLIOComponentDescriptor) Implements IMASComponentRegistrationProvider.GetComponents
            ' A new list is made on every call, and every Create call runs again each time. Two
            ' calls therefore give two separate lists, and nothing is cached on the provider.
            Dim components As New List(Of DRAVOLIOComponentDescriptor)()

            ' The seven Register calls append in turn to the one list, and the returned order
            ' follows them. Moving a call moves its whole group within the enumeration, while
            ' entries inside a group keep their source order.
            RegisterButtons(components)
            ' Appends fourteen entries. They run from passive text through passive and composite
            ' cards, and despite the heading they also cover avatars, tag input, a data form and a
            ' timeline.
            RegisterTextValidationFeedback(components)
            ' Appends fourteen entries. These include the one FloatContent descriptor (the
            ' panel-shell float host) and the separate descriptor for the overlay type nested
            ' inside it.
            RegisterMenusProgressContainers(components)
            ' Appends fourteen entries. Two popup views are CompositeContent with Nothing for
            ' ControlKind, and the other twelve are Control entries with named kinds.
            RegisterSelectorsInputs(components)
            ' Appends seven entries. Four of them carry Nothing for ControlKind: two are
            ' CompositeContent (file browser and picker navigation bar) and two are DialogContent
            ' (picker control and explorer view).
            RegisterFilesLists(components)
            ' Appends twelve entries, all in the Control category with a named ControlKind.
            ' Several sit in the flat Generic family, which has no shadow and no radius.
            RegisterDataNavigationVisualization(components)
            ' Appends eighteen Control entries, most of them Card-family panels that take pointer
            ' and keyboard input and are focusable.
            RegisterMediaAndCompositeViews(components)

            ' Worked total: 3 + 14 + 14 + 14 + 7 + 12 + 18 = 82 descriptors, one per type, with no
            ' type added twice. The caller receives the list itself, typed as IEnumerable.
            Return components
        End Function

        ' ── Buttons ──────────────────────────────────────────────────────────────

        Private Shared Sub RegisterButtons(list As List(Of DRAVOLIOComponentDescriptor))

            ' The baseline action button pairs Action material with the Button surface and the
            ' TextOnAccent color, and TextOnAccent appears on no entry other than this and the
            ' split button. Its PointerAndKeyboard input and Focusable focus set it apart from the
            ' glyph button at the end of this method.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOButton)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.ButtonDravolio,
                DRAVOLIOMaterialRole.Action,
                MelneZaRole.Button,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Button,
                ZenleNorColorRole.TextOnAccent,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.ButtonDravolio,
                DRAVOLIOTypographyRole.Button,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Identical to DRAVOLIOButton in every slot except ControlKind. A style change meant for
            ' both buttons has to be made in both entries.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOSplitButton)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.ButtonDravolio,
                DRAVOLIOMaterialRole.Action,
                MelneZaRole.Button,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Button,
                ZenleNorColorRole.TextOnAccent,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.SplitButton,
                DRAVOLIOTypographyRole.Button,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Keeps the button family, material, shadow, radius, surface and Interactive state of
            ' the two buttons above. It swaps in Icon color (used nowhere else), no typography,
            ' PointerOnly input and NotFocusable focus, so this is the one button registered as
            ' not focusable.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.GlyphButton)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.ButtonDravolio,
                DRAVOLIOMaterialRole.Action,
                MelneZaRole.Button,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Button,
                ZenleNorColorRole.Icon,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.GlyphButton,
                DRAVOLIOTypographyRole.None,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerOnly,
                DRAVOLIOFocusRole.NotFocusable))

        End Sub

        ' ── Text / Validation feedback ───────────────────────────────────────────

        Private Shared Sub RegisterTextValidationFeedback(list As List(Of DRAVOLIOComponentDescriptor))

            ' Title and the label below share every slot except typography (Header here, Body on
            ' the label) and ControlKind. Both are in the Generic family, and in this provider
            ' every Generic entry has ShadowRole.None and RadiusRole.None.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOTitle)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Generic,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.None,
                DRAVOLIORadiusRole.None,
                ZenleNorSurfaceRole.Control,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Passive,
                Values.CommonEnums.ControlKind.Title,
                DRAVOLIOTypographyRole.Header,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

            ' The plain passive-text baseline: Control material and surface, Passive MelneZaRole,
            ' state and input, and NotFocusable. The validation message below changes only color,
            ' typography and kind from this entry.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOLabel)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Generic,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.None,
                DRAVOLIORadiusRole.None,
                ZenleNorSurfaceRole.Control,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Passive,
                Values.CommonEnums.ControlKind.Label,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

            ' TextMuted appears on this entry alone. With Caption typography, it is the only
            ' difference besides ControlKind between the validation message and the label above.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOValidationMessage)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Generic,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.None,
                DRAVOLIORadiusRole.None,
                ZenleNorSurfaceRole.Control,
                ZenleNorColorRole.TextMuted,
                ZenleNorStateRole.Passive,
                Values.CommonEnums.ControlKind.ValidationMessage,
                DRAVOLIOTypographyRole.Caption,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

            ' Uses the passive card profile: Card family, Panel material and surface, Soft shadow,
            ' family radius, TextBody, Passive state, Body typography, Passive input and
            ' NotFocusable. The applied filters bar, status banner, empty state, loading skeleton
            ' and app layout repeat it with only ControlKind changed, so a change to the profile
            ' has to be made in each of them.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOFormValidationSummary)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Passive,
                Values.CommonEnums.ControlKind.FormValidationSummary,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

            ' A copy of the validation summary's passive card profile.
            ' ControlKind.AppliedFiltersBar is the only slot that differs, so this descriptor
            ' gives it no interactive state, input or focus.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOAppliedFiltersBar)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Passive,
                Values.CommonEnums.ControlKind.AppliedFiltersBar,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

            ' The Chip family with Control material and surface, no shadow but family radius,
            ' Accent color and Caption typography. The two avatar entries later in this method
            ' share the Chip family but use Soft shadow and are interactive and focusable, while
            ' this badge is passive and not focusable.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOBadge)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Chip,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.None,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Control,
                ZenleNorColorRole.Accent,
                ZenleNorStateRole.Passive,
                Values.CommonEnums.ControlKind.Badge,
                DRAVOLIOTypographyRole.Caption,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

            ' Another copy of the passive card profile. The notification panel that follows keeps
            ' this card look but changes MelneZaRole, state, input and focus.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOStatusBanner)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Passive,
                Values.CommonEnums.ControlKind.StatusBanner,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

            ' The passive card look with Composite MelneZaRole, Interactive state, RoutedContainer
            ' input and FocusScope focus. The group box, expander, accordion, wizard and side
            ' panel use the same RoutedContainer and FocusScope pair.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIONotificationPanel)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.NotificationPanel,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.RoutedContainer,
                DRAVOLIOFocusRole.FocusScope))

            ' Matches the notification panel except for input and focus, with PointerAndKeyboard
            ' and Focusable in place of RoutedContainer and FocusScope. The timeline, file drop
            ' zone, calendar view and transfer list reuse this profile, changing only ControlKind.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOCommandPalette)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.CommandPalette,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' A Selectable Chip entry with Control material and surface, Soft shadow and
            ' Interactive state. Of the three Chip entries, this avatar and the avatar group are
            ' focusable and the badge is not.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOAvatar)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Chip,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Control,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.Avatar,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Differs from the single avatar in two ways: Panel material and surface instead of
            ' Control, and Composite MelneZaRole instead of Selectable. Color, state, typography,
            ' input and focus are the same as the avatar's.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOAvatarGroup)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Chip,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.AvatarGroup,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Input family, material and surface with no shadow, and Composite MelneZaRole. Its
            ' PointerAndKeyboard and Focusable pair differs from the date range picker, another
            ' Composite entry with Input material, which uses RoutedContainer and FocusScope.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOTagInput)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Input,
                DRAVOLIOMaterialRole.Input,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.None,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Input,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.TagInput,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Sits in the Input family but takes the card-style slots: Panel material and surface
            ' with Soft shadow. Family and material are chosen separately per entry, not derived
            ' from one another.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIODataForm)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Input,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.DataForm,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Same slots as the command palette, changing only ControlKind: Card family,
            ' Composite, Interactive, PointerAndKeyboard and Focusable.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOTimeline)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.Timeline,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

        End Sub

        ' ── Menus / Progress / Containers ────────────────────────────────────────

        Private Shared Sub RegisterMenusProgressContainers(list As List(Of DRAVOLIOComponentDescriptor))

            ' The Menu family appears on this entry alone. It pairs Control material and surface
            ' with Soft shadow and Composite MelneZaRole, yet it is a focusable PointerAndKeyboard
            ' entry, while the toolbar (also Composite) is a RoutedContainer with FocusScope.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOMenuBar)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Menu,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Control,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.MenuBar,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Floating interaction does not set a float role. The callout keeps DRAVOLIOFloatRole.None,
            ' and only the panel-shell float host passes a float role other than None. Its
            ' Interactive state sits alongside Passive input and NotFocusable focus.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOCallout)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Tooltip,
                DRAVOLIOMaterialRole.Tooltip,
                MelneZaRole.Floating,
                DRAVOLIOShadowRole.Tooltip,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Tooltip,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.Callout,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

            ' ── Container - Card sub-components ──────────────────────────────

            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOEmptyState)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Passive,
                Values.CommonEnums.ControlKind.EmptyState,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

            ' The empty state above and this skeleton are identical except for ControlKind. Both
            ' use the passive card profile, so neither takes part in input or focus routing.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOLoadingSkeleton)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Passive,
                Values.CommonEnums.ControlKind.LoadingSkeleton,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

            ' ProgressBar family with Control material and surface, Soft shadow, Accent color and
            ' no typography. The operation progress box below shares the family but uses Panel
            ' material and surface, TextBody color and Body typography.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOProgressBar)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.ProgressBar,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Control,
                ZenleNorColorRole.Accent,
                ZenleNorStateRole.Passive,
                Values.CommonEnums.ControlKind.ProgressBar,
                DRAVOLIOTypographyRole.None,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

            ' Apart from its ProgressBar family, every slot here matches the passive card profile
            ' of the status banner, ControlKind included. Editing the card profile elsewhere does
            ' not reach this entry.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOOperationProgressBox)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.ProgressBar,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Passive,
                Values.CommonEnums.ControlKind.OperationProgressBox,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

            ' ── Container - Section ──────────────────────────────────────────

            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOGroupBox)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.GroupBox,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Passive,
                Values.CommonEnums.ControlKind.GroupBox,
                DRAVOLIOTypographyRole.Header,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.RoutedContainer,
                DRAVOLIOFocusRole.FocusScope))

            ' Identical to the group box above except for state, which is Interactive here and
            ' Passive on the group box. All five GroupBox-family entries use Header typography,
            ' Panel material and surface, and Soft shadow.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOExpander)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.GroupBox,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.Expander,
                DRAVOLIOTypographyRole.Header,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.RoutedContainer,
                DRAVOLIOFocusRole.FocusScope))

            ' Shares every slot with the expander except ControlKind. Both are Composite,
            ' Interactive, RoutedContainer with FocusScope.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOAccordion)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.GroupBox,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.Accordion,
                DRAVOLIOTypographyRole.Header,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.RoutedContainer,
                DRAVOLIOFocusRole.FocusScope))

            ' Differs from its GroupBox-family neighbors in three slots: Selectable MelneZaRole
            ' instead of Composite, Navigation state, and PointerAndKeyboard with Focusable
            ' instead of a routed focus scope.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOStepper)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.GroupBox,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Navigation,
                Values.CommonEnums.ControlKind.Stepper,
                DRAVOLIOTypographyRole.Header,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Shares Navigation state with the stepper but keeps the group box's Composite,
            ' RoutedContainer and FocusScope slots. In this family, then, Navigation state comes
            ' with more than one input role.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOWizard)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.GroupBox,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Navigation,
                Values.CommonEnums.ControlKind.Wizard,
                DRAVOLIOTypographyRole.Header,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.RoutedContainer,
                DRAVOLIOFocusRole.FocusScope))

            ' Dialog material, surface and shadow in the PanelShell family, but Control category
            ' with DRAVOLIOFloatRole.None. In this family only the float host below carries a Dialog
            ' float role.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOSidePanel)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.PanelShell,
                DRAVOLIOMaterialRole.Dialog,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Dialog,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Dialog,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.SidePanel,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.RoutedContainer,
                DRAVOLIOFocusRole.FocusScope))

            ' This entry has the FloatContent category and passes no ControlKind. Nothing here
            ' gives the default value of that parameter's type, or no value if that type is
            ' nullable, rather than a named kind. It is the only entry with DRAVOLIOFloatRole.Dialog
            ' and DRAVOLIOFocusRole.ModalFocusScope. It matches the side panel above except for
            ' category, Floating interaction, float role, focus role and kind.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Rendering.DRAVOLIOPanelShellFloatHost)(
                DRAVOLIOComponentCategory.FloatContent,
                Values.CommonEnums.SurfaceFamily.PanelShell,
                DRAVOLIOMaterialRole.Dialog,
                MelneZaRole.Floating,
                DRAVOLIOShadowRole.Dialog,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Dialog,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Nothing,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.Dialog,
                DRAVOLIOInputRole.RoutedContainer,
                DRAVOLIOFocusRole.ModalFocusScope))

            ' The nested overlay type gets its own descriptor. It is CompositeContent rather than
            ' the host's FloatContent, has no shadow and no radius, and is passive throughout. It
            ' still keeps the host's Dialog material and surface. DRAVOLIOOverlayRole stays None here,
            ' as it does in every entry of this provider.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Rendering.DRAVOLIOPanelShellFloatHost.DRAVOLIOPanelShellScrollOverlay)(
                DRAVOLIOComponentCategory.CompositeContent,
                Values.CommonEnums.SurfaceFamily.PanelShell,
                DRAVOLIOMaterialRole.Dialog,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.None,
                DRAVOLIORadiusRole.None,
                ZenleNorSurfaceRole.Dialog,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Passive,
                Nothing,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

        End Sub

        ' ── Selectors / Inputs ────────────────────────────────────────────────────
        Private Shared Sub RegisterSelectorsInputs(list As List(Of DRAVOLIOComponentDescriptor))

            ' Compared with the callout, the tooltip is Passive in MelneZaRole and state and uses
            ' Caption rather than Body typography, while family, material, shadow, surface, input
            ' and focus match. It is registered in this method, ahead of the selectors, rather
            ' than beside the callout.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOTooltip)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Tooltip,
                DRAVOLIOMaterialRole.Tooltip,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.Tooltip,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Tooltip,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Passive,
                Values.CommonEnums.ControlKind.Tooltip,
                DRAVOLIOTypographyRole.Caption,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

            ' ── Selectors ───────────────────────────────────────────────────

            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOSegmentedControl)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.SegmentedControl,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Control,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Selectable,
                Values.CommonEnums.ControlKind.SegmentedControl,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerOnly,
                DRAVOLIOFocusRole.NotFocusable))

            ' Identical to the segmented control above except for surface family (SelectorItem
            ' instead of SegmentedControl) and ControlKind. Both are Selectable, use Control
            ' shadow, and are PointerOnly and NotFocusable.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOSelectorItemControl)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.SelectorItem,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Control,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Selectable,
                Values.CommonEnums.ControlKind.SelectorItem,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerOnly,
                DRAVOLIOFocusRole.NotFocusable))

            ' Unlike the two selectors above, the tab control has no shadow, uses the TabStrip
            ' family, takes Navigation state instead of Selectable, and is PointerAndKeyboard with
            ' Focusable focus.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOTabControl)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.TabStrip,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.None,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Control,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Navigation,
                Values.CommonEnums.ControlKind.TabControl,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' ── Inputs ───────────────────────────────────────────────────────

            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOColorPicker)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.ColorPicker,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Input,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Control,
                ZenleNorColorRole.Accent,
                ZenleNorStateRole.Editable,
                Values.CommonEnums.ControlKind.ColorPicker,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerOnly,
                DRAVOLIOFocusRole.NotFocusable))

            ' Checkbox, radio button and toggle switch share every slot except surface family and
            ' ControlKind: Input material and surface, Selectable MelneZaRole and state, Control
            ' shadow, PointerAndKeyboard and Focusable. The color picker above differs with
            ' Control material, Input MelneZaRole, Editable state and PointerOnly, NotFocusable
            ' input.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOCheckBox)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.CheckBox,
                DRAVOLIOMaterialRole.Input,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Input,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Selectable,
                Values.CommonEnums.ControlKind.CheckBox,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Combo box, date picker and time picker are identical apart from ControlKind. Each
            ' uses the ComboBox family, Input material and surface, Input MelneZaRole, Editable
            ' state, and PointerAndKeyboard with Focusable.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOComboBox)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.ComboBox,
                DRAVOLIOMaterialRole.Input,
                MelneZaRole.Input,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Input,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Editable,
                Values.CommonEnums.ControlKind.ComboBox,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' The DatePickerCalendarView type registered next gets its own descriptor, with a
            ' different category, family, material, shadow and surface from this entry.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIODatePicker)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.ComboBox,
                DRAVOLIOMaterialRole.Input,
                MelneZaRole.Input,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Input,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Editable,
                Values.CommonEnums.ControlKind.DatePicker,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' DropDown family with Popup material, shadow and surface, the popup profile, and
            ' CompositeContent with Nothing for ControlKind. The clock view registered later in
            ' this method is identical in every slot.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIODatePickerCalendarView)(
                DRAVOLIOComponentCategory.CompositeContent,
                Values.CommonEnums.SurfaceFamily.DropDown,
                DRAVOLIOMaterialRole.Popup,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Popup,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Popup,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Editable,
                Nothing,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.RoutedContainer,
                DRAVOLIOFocusRole.FocusScope))

            ' Same slots as the combo box and date picker, with ControlKind.TimePicker the only
            ' difference.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOTimePicker)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.ComboBox,
                DRAVOLIOMaterialRole.Input,
                MelneZaRole.Input,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Input,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Editable,
                Values.CommonEnums.ControlKind.TimePicker,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Differs from the single date picker only in MelneZaRole (Composite) and in input and
            ' focus (RoutedContainer with FocusScope). Family, material, shadow, surface, state
            ' and typography stay the same.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIODateRangePicker)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.ComboBox,
                DRAVOLIOMaterialRole.Input,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Input,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Editable,
                Values.CommonEnums.ControlKind.DateRangePicker,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.RoutedContainer,
                DRAVOLIOFocusRole.FocusScope))

            ' A copy of the date picker calendar view in every slot. A style change meant for both
            ' popup views has to be made in both entries.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOTimePickerClockView)(
                DRAVOLIOComponentCategory.CompositeContent,
                Values.CommonEnums.SurfaceFamily.DropDown,
                DRAVOLIOMaterialRole.Popup,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Popup,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Popup,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Editable,
                Nothing,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.RoutedContainer,
                DRAVOLIOFocusRole.FocusScope))

            ' Same profile as the checkbox, with the RadioButton family and kind.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIORadioButton)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.RadioButton,
                DRAVOLIOMaterialRole.Input,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Input,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Selectable,
                Values.CommonEnums.ControlKind.RadioButton,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' The third entry with the checkbox profile, differing only in the ToggleSwitch family
            ' and kind.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOToggleSwitch)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.ToggleSwitch,
                DRAVOLIOMaterialRole.Input,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Input,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Selectable,
                Values.CommonEnums.ControlKind.ToggleSwitch,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

        End Sub

        ' ── Files / Lists ─────────────────────────────────────────────────────────

        Private Shared Sub RegisterFilesLists(list As List(Of DRAVOLIOComponentDescriptor))

            ' A CompositeContent list surface with ListSurface family and material, List surface,
            ' no shadow, Navigation state and a routed focus scope. Unlike the list view at the
            ' end of this method, it is not a Control entry and names no ControlKind.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOFileBrowser)(
                DRAVOLIOComponentCategory.CompositeContent,
                Values.CommonEnums.SurfaceFamily.ListSurface,
                DRAVOLIOMaterialRole.ListSurface,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.None,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.List,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Navigation,
                Nothing,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.RoutedContainer,
                DRAVOLIOFocusRole.FocusScope))

            ' DialogContent in the PanelShell family with Dialog material, shadow and surface.
            ' Apart from category and the Nothing ControlKind, its slots equal those of the side
            ' panel among the containers.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOFilePickerControl)(
                DRAVOLIOComponentCategory.DialogContent,
                Values.CommonEnums.SurfaceFamily.PanelShell,
                DRAVOLIOMaterialRole.Dialog,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Dialog,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Dialog,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Nothing,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.RoutedContainer,
                DRAVOLIOFocusRole.FocusScope))

            ' The TopBar family and the Header surface appear on this entry alone. It pairs
            ' Control material with the Header surface, while the other Control-material entries
            ' use the Control surface, or Panel on the chart legend.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOFilePickerNavigationBar)(
                DRAVOLIOComponentCategory.CompositeContent,
                Values.CommonEnums.SurfaceFamily.TopBar,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.None,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Header,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Navigation,
                Nothing,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.RoutedContainer,
                DRAVOLIOFocusRole.FocusScope))

            ' List box, list view and tile box share ListSurface material, List surface, Control
            ' shadow and Selectable state. The list box and tile box are PointerOnly and
            ' NotFocusable; the list view is PointerAndKeyboard and Focusable.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOListBox)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.ListBox,
                DRAVOLIOMaterialRole.ListSurface,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.List,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Selectable,
                Values.CommonEnums.ControlKind.ListBox,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerOnly,
                DRAVOLIOFocusRole.NotFocusable))

            ' The only entry with Draggable MelneZaRole. It has Generic-family styling (no shadow,
            ' no radius), Border color and no typography. It is Interactive with PointerOnly input
            ' but NotFocusable.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOFileExplorerSplitterControl)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Generic,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Draggable,
                DRAVOLIOShadowRole.None,
                DRAVOLIORadiusRole.None,
                ZenleNorSurfaceRole.Control,
                ZenleNorColorRole.Border,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.FileExplorerSplitter,
                DRAVOLIOTypographyRole.None,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerOnly,
                DRAVOLIOFocusRole.NotFocusable))

            ' Matches the file picker control except for state, which is Navigation instead of
            ' Interactive. Both are DialogContent with Nothing for ControlKind and form a routed
            ' focus scope.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOFileExplorerView)(
                DRAVOLIOComponentCategory.DialogContent,
                Values.CommonEnums.SurfaceFamily.PanelShell,
                DRAVOLIOMaterialRole.Dialog,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Dialog,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Dialog,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Navigation,
                Nothing,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.RoutedContainer,
                DRAVOLIOFocusRole.FocusScope))

            ' Unlike the list box, it uses the ListSurface family shared with the file browser and
            ' tree view. It takes keyboard as well as pointer input, which puts it in the
            ' Focusable group.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOListView)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.ListSurface,
                DRAVOLIOMaterialRole.ListSurface,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.List,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Selectable,
                Values.CommonEnums.ControlKind.ListView,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

        End Sub

#Region "Data / Navigation / Visualization"

        ''' <summary>
        ''' Holds list-style surfaces (data grid, property grid, tree view), a chart, and flat
        ''' Generic-family bars with no shadow or radius (toolbar parts, navigation bar, breadcrumb,
        ''' pagination), plus two Input-family entries.
        ''' </summary>
        Private Shared Sub RegisterDataNavigationVisualization(list As List(Of DRAVOLIOComponentDescriptor))

            ' Uses ListSurface material and List surface with Control shadow in the DataGrid
            ' family. The tree grid and pivot table, in the same family, use Panel material and
            ' surface with Soft shadow instead.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIODataGrid)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.DataGrid,
                DRAVOLIOMaterialRole.ListSurface,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.List,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Selectable,
                Values.CommonEnums.ControlKind.DataGrid,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Passive in MelneZaRole, state and input, and NotFocusable, yet given Control shadow
            ' and Accent color. The chart legend shares the Chart family but is Selectable,
            ' Interactive and focusable.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOChart)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Chart,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Control,
                ZenleNorColorRole.Accent,
                ZenleNorStateRole.Passive,
                Values.CommonEnums.ControlKind.Chart,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

            ' Same slots as the data grid, with the PropertyGrid family and kind.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOPropertyGrid)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.PropertyGrid,
                DRAVOLIOMaterialRole.ListSurface,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.List,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Selectable,
                Values.CommonEnums.ControlKind.PropertyGrid,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Differs from the data grid in family (ListSurface) and in state (Navigation instead
            ' of Selectable); material, surface, shadow, input and focus are the same.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOTreeView)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.ListSurface,
                DRAVOLIOMaterialRole.ListSurface,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.List,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Navigation,
                Values.CommonEnums.ControlKind.TreeView,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' A Generic-family Composite entry that is a RoutedContainer with FocusScope. The file
            ' explorer navigation bar below repeats this profile with only ControlKind changed.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOToolbar)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Generic,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.None,
                DRAVOLIORadiusRole.None,
                ZenleNorSurfaceRole.Control,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.Toolbar,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.RoutedContainer,
                DRAVOLIOFocusRole.FocusScope))

            ' Identical to the separator below except for color, which is TextBody here and Border
            ' on the separator. Neither has typography, and both are Passive and NotFocusable.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOToolbarSpacer)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Generic,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.None,
                DRAVOLIORadiusRole.None,
                ZenleNorSurfaceRole.Control,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Passive,
                Values.CommonEnums.ControlKind.ToolbarSpacer,
                DRAVOLIOTypographyRole.None,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

            ' Shares the Border color with the file explorer splitter, the only other entry that
            ' uses it. Unlike the splitter, it is Passive throughout.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOToolbarSeparator)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Generic,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.None,
                DRAVOLIORadiusRole.None,
                ZenleNorSurfaceRole.Control,
                ZenleNorColorRole.Border,
                ZenleNorStateRole.Passive,
                Values.CommonEnums.ControlKind.ToolbarSeparator,
                DRAVOLIOTypographyRole.None,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

            ' Combines input styling (Input family, material and surface, family radius, no
            ' shadow) with passive behavior slots: Passive MelneZaRole, state and input, and
            ' NotFocusable.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOPathDisplayBox)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Input,
                DRAVOLIOMaterialRole.Input,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.None,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Input,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Passive,
                Values.CommonEnums.ControlKind.PathDisplayBox,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

            ' Copies the toolbar's profile, so it is a Generic-family routed container in the
            ' Control category. The file picker navigation bar, by contrast, is CompositeContent
            ' with the TopBar family and the Header surface.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOFileExplorerNavigationBar)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Generic,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.None,
                DRAVOLIORadiusRole.None,
                ZenleNorSurfaceRole.Control,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.FileExplorerNavigationBar,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.RoutedContainer,
                DRAVOLIOFocusRole.FocusScope))

            ' Breadcrumb and pagination are identical apart from ControlKind: Generic family,
            ' Composite MelneZaRole, Navigation state, PointerAndKeyboard and Focusable.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOBreadcrumb)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Generic,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.None,
                DRAVOLIORadiusRole.None,
                ZenleNorSurfaceRole.Control,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Navigation,
                Values.CommonEnums.ControlKind.Breadcrumb,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Shares the Generic family and Composite MelneZaRole with the toolbar, but is a
            ' focusable PointerAndKeyboard entry rather than a RoutedContainer with FocusScope.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOPagination)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Generic,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.None,
                DRAVOLIORadiusRole.None,
                ZenleNorSurfaceRole.Control,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Navigation,
                Values.CommonEnums.ControlKind.Pagination,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Input family, material and surface with no shadow. It pairs Selectable MelneZaRole
            ' with Interactive state, while the checkbox group pairs Selectable with Selectable
            ' state.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOSlider)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Input,
                DRAVOLIOMaterialRole.Input,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.None,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Input,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.Slider,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

        End Sub

#End Region

        ''' <summary>
        ''' Most entries here use Card-family panel slots and differ mainly in MelneZaRole and
        ''' state. The exceptions are the DataGrid-family tree grid and pivot table, the
        ''' Chart-family legend and the ListSurface-material tile box.
        ''' </summary>
        Private Shared Sub RegisterMediaAndCompositeViews(list As List(Of DRAVOLIOComponentDescriptor))

            ' Uses the command palette's Composite, Interactive, focusable card profile. The
            ' calendar view and transfer list that follow share it, changing only ControlKind.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOFileDropZone)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.FileDropZone,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' A Control entry with a named kind and the Composite card profile. It does not share
            ' the popup CompositeContent slots of the date picker calendar view, so the two
            ' descriptors change independently.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOCalendarView)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.CalendarView,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' The third use in this method of the Composite interactive card profile. ControlKind
            ' is its only difference from the two entries above.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOTransferList)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Composite,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.TransferList,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Opens the Selectable card profile, which is the Composite card profile with
            ' Selectable MelneZaRole. The filter builder, kanban board, agenda view, content
            ' carousel, dashboard grid, master-detail view and split view repeat it exactly except
            ' for ControlKind.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIORating)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.Rating,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' This is the only entry with DRAVOLIOInputRole.None and DRAVOLIOFocusRole.None, and the only
            ' one with Title typography. The other passive cards use Passive input and
            ' NotFocusable focus instead.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOMetricCard)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Passive,
                Values.CommonEnums.ControlKind.MetricCard,
                DRAVOLIOTypographyRole.Title,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.None,
                DRAVOLIOFocusRole.None))

            ' Same Selectable card profile as the rating entry above. Each call passes its own
            ' arguments, so editing one entry leaves the others unchanged.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOFilterBuilder)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.FilterBuilder,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Selectable card profile, with ControlKind.KanbanBoard the only difference from the
            ' rating entry.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOKanbanBoard)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.KanbanBoard,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Selectable card profile again. Entries in this method are not grouped by profile, so
            ' matching entries are spread through it.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOAgendaView)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.AgendaView,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' The Selectable card slots with the DataGrid family in place of Card. The pivot table
            ' below is identical apart from ControlKind.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOTreeGrid)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.DataGrid,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.TreeGrid,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Shares the DataGrid family with the data grid but not its material, surface or
            ' shadow: Panel and Soft here, against ListSurface, List and Control there.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOPivotTable)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.DataGrid,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.PivotTable,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Selectable card profile, with ControlKind.ContentCarousel the sole difference from
            ' the rating entry.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOContentCarousel)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.ContentCarousel,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' The one Card-family Selectable entry whose state is Navigation instead of
            ' Interactive; the other slots match the rating entry.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIONavigationRail)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Navigation,
                Values.CommonEnums.ControlKind.NavigationRail,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Selectable card profile, differing from the rating entry only in
            ' ControlKind.DashboardGrid.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIODashboardGrid)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.DashboardGrid,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Selectable card profile, differing from the rating entry only in
            ' ControlKind.MasterDetailView.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOMasterDetailView)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.MasterDetailView,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Mixes slots: Chart family, Control material and Control shadow, but a Panel surface.
            ' No other entry pairs Control material with a Panel surface. Unlike the chart, it is
            ' Selectable, Interactive and focusable.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOChartLegend)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Chart,
                DRAVOLIOMaterialRole.Control,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.ChartLegend,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Selectable card profile, differing from the rating entry only in
            ' ControlKind.SplitView.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOSplitView)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Interactive,
                Values.CommonEnums.ControlKind.SplitView,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerAndKeyboard,
                DRAVOLIOFocusRole.Focusable))

            ' Reuses the passive card profile of the validation summary and status banner,
            ' changing only ControlKind. It is the one passive, NotFocusable entry among the
            ' interactive views in this method apart from the metric card.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOAppLayout)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.Card,
                DRAVOLIOMaterialRole.Panel,
                MelneZaRole.Passive,
                DRAVOLIOShadowRole.Soft,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.Panel,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Passive,
                Values.CommonEnums.ControlKind.AppLayout,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.Passive,
                DRAVOLIOFocusRole.NotFocusable))

            ' Matches the list box in every slot except family and kind: ListSurface material,
            ' List surface, Selectable, Control shadow, PointerOnly and NotFocusable. The TileBox
            ' family appears on this entry alone.
            list.Add(DRAVOLIOComponentDescriptor.Create(Of DRAVOLIOTileBox)(
                DRAVOLIOComponentCategory.Control,
                Values.CommonEnums.SurfaceFamily.TileBox,
                DRAVOLIOMaterialRole.ListSurface,
                MelneZaRole.Selectable,
                DRAVOLIOShadowRole.Control,
                DRAVOLIORadiusRole.SurfaceFamily,
                ZenleNorSurfaceRole.List,
                ZenleNorColorRole.TextBody,
                ZenleNorStateRole.Selectable,
                Values.CommonEnums.ControlKind.TileBox,
                DRAVOLIOTypographyRole.Body,
                DRAVOLIOOverlayRole.None,
                DRAVOLIOFloatRole.None,
                DRAVOLIOInputRole.PointerOnly,
                DRAVOLIOFocusRole.NotFocusable))

        End Sub

    End Class

End Namespace
