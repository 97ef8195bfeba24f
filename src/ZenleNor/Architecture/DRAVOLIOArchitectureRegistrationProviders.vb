Option Strict On
Option Explicit On

Imports ZenleNor.Values

Namespace ZenleNor.Architecture

    ''' <summary>
    ''' Registers the composite content that is neither a control nor a float: the top bar, a
    ''' routed container with its own focus scope. Arguments follow the positional order of
    ''' DRAVOLIOComponentDescriptor.Create.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentCompositionArchitectureProvider
        Implements IMASComponentRegistrationProvider

        ''' <summary>
        ''' Builds a new list on each call. The fifteen positional arguments run in this order:
        ''' category, surface family, material, MelneZaRole, shadow, radius, surface role, colour
        ''' role, state role, control kind, typography, overlay, float, input and focus. The top bar
        ''' is the only descriptor across these providers with radius None, and it pairs the Header
        ''' surface role with Header typography.
        ''' </summary>
        Public Function GetComponents() As IEnumerable(Of DRAVOLIOComponentDescriptor) Implements IMASComponentRegistrationProvider.GetComponents
            Return New List(Of DRAVOLIOComponentDescriptor) From {
                DRAVOLIOComponentDescriptor.Create(Of Components.DRAVOLIOTopBarComponent)(DRAVOLIOComponentCategory.CompositeContent, CommonEnums.SurfaceFamily.TopBar, DRAVOLIOMaterialRole.Shell, MelneZaRole.Composite, DRAVOLIOShadowRole.Shell, DRAVOLIORadiusRole.None, ZenleNorSurfaceRole.Header, ZenleNorColorRole.TextBody, ZenleNorStateRole.Passive, CommonEnums.ControlKind.TopBar, DRAVOLIOTypographyRole.Header, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.None, DRAVOLIOInputRole.RoutedContainer, DRAVOLIOFocusRole.FocusScope)}
        End Function

    End Class

    ''' <summary>
    ''' Registers the internal surfaces whose look comes from theme recipes and visual styles: the
    ''' card and the segmented control. Both are InternalSurface and never take focus. The
    ''' segmented control passes no ControlKind, because the public DRAVOLIOSegmentedControl that
    ''' hosts it owns ControlKind.SegmentedControl.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentThemeSystemArchitectureProvider
        Implements IMASComponentRegistrationProvider

        ''' <summary>
        ''' Two descriptors, both with the surface-family radius and TextBody colour. The card names
        ''' ControlKind.Card and takes Passive input. The segmented control passes Nothing in the
        ''' control kind slot, takes pointer input only and carries Selectable in both its
        ''' MelneZaRole and state role.
        ''' </summary>
        Public Function GetComponents() As IEnumerable(Of DRAVOLIOComponentDescriptor) Implements IMASComponentRegistrationProvider.GetComponents
            Return New List(Of DRAVOLIOComponentDescriptor) From {
                DRAVOLIOComponentDescriptor.Create(Of Controls.DRAVOLIOCard)(DRAVOLIOComponentCategory.InternalSurface, CommonEnums.SurfaceFamily.Card, DRAVOLIOMaterialRole.Panel, MelneZaRole.Passive, DRAVOLIOShadowRole.Soft, DRAVOLIORadiusRole.SurfaceFamily, ZenleNorSurfaceRole.Panel, ZenleNorColorRole.TextBody, ZenleNorStateRole.Passive, CommonEnums.ControlKind.Card, DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.None, DRAVOLIOInputRole.Passive, DRAVOLIOFocusRole.NotFocusable),
                DRAVOLIOComponentDescriptor.Create(Of Components.SegmentedControl)(DRAVOLIOComponentCategory.InternalSurface, CommonEnums.SurfaceFamily.SegmentedControl, DRAVOLIOMaterialRole.Control, MelneZaRole.Selectable, DRAVOLIOShadowRole.Control, DRAVOLIORadiusRole.SurfaceFamily, ZenleNorSurfaceRole.Control, ZenleNorColorRole.TextBody, ZenleNorStateRole.Selectable, Nothing, DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.None, DRAVOLIOInputRole.PointerOnly, DRAVOLIOFocusRole.NotFocusable)}
        End Function

    End Class

    ''' <summary>
    ''' Registers the render-contract marker types that renderers resolve by type: the scroll bar,
    ''' list and tree rows, tiles and the panel shell. All are InternalSurface, pointer only or
    ''' passive, and not focusable.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOComponentRenderingArchitectureProvider
        Implements IMASComponentRegistrationProvider

        ''' <summary>
        ''' Five descriptors. The tree row and list row are identical except for ControlKind,
        ''' TreeRow versus ListRow, so a lookup by SurfaceFamily.Row alone finds both. The scroll
        ''' bar alone uses the Border colour and no typography. The tile takes the ListSurface
        ''' material with the Control shadow. The panel shell shares the top bar's Shell material
        ''' and shadow but is an InternalSurface with Passive input.
        ''' </summary>
        Public Function GetComponents() As IEnumerable(Of DRAVOLIOComponentDescriptor) Implements IMASComponentRegistrationProvider.GetComponents
            Return New List(Of DRAVOLIOComponentDescriptor) From {
                DRAVOLIOComponentDescriptor.Create(Of Scroll.DRAVOLIOScrollBarContract)(DRAVOLIOComponentCategory.InternalSurface, CommonEnums.SurfaceFamily.ScrollBar, DRAVOLIOMaterialRole.Control, MelneZaRole.Scrollable, DRAVOLIOShadowRole.Soft, DRAVOLIORadiusRole.SurfaceFamily, ZenleNorSurfaceRole.Control, ZenleNorColorRole.Border, ZenleNorStateRole.Interactive, CommonEnums.ControlKind.ScrollBar, DRAVOLIOTypographyRole.None, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.None, DRAVOLIOInputRole.PointerOnly, DRAVOLIOFocusRole.NotFocusable),
                DRAVOLIOComponentDescriptor.Create(Of Components.ListRendering.DRAVOLIOTreeRowContract)(DRAVOLIOComponentCategory.InternalSurface, CommonEnums.SurfaceFamily.Row, DRAVOLIOMaterialRole.Control, MelneZaRole.Selectable, DRAVOLIOShadowRole.Soft, DRAVOLIORadiusRole.SurfaceFamily, ZenleNorSurfaceRole.List, ZenleNorColorRole.TextBody, ZenleNorStateRole.Selectable, CommonEnums.ControlKind.TreeRow, DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.None, DRAVOLIOInputRole.PointerOnly, DRAVOLIOFocusRole.NotFocusable),
                DRAVOLIOComponentDescriptor.Create(Of Components.DRAVOLIOTileItemContract)(DRAVOLIOComponentCategory.InternalSurface, CommonEnums.SurfaceFamily.Tile, DRAVOLIOMaterialRole.ListSurface, MelneZaRole.Selectable, DRAVOLIOShadowRole.Control, DRAVOLIORadiusRole.SurfaceFamily, ZenleNorSurfaceRole.List, ZenleNorColorRole.TextBody, ZenleNorStateRole.Selectable, CommonEnums.ControlKind.Tile, DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.None, DRAVOLIOInputRole.PointerOnly, DRAVOLIOFocusRole.NotFocusable),
                DRAVOLIOComponentDescriptor.Create(Of Components.ListRendering.DRAVOLIOListRowContract)(DRAVOLIOComponentCategory.InternalSurface, CommonEnums.SurfaceFamily.Row, DRAVOLIOMaterialRole.Control, MelneZaRole.Selectable, DRAVOLIOShadowRole.Soft, DRAVOLIORadiusRole.SurfaceFamily, ZenleNorSurfaceRole.List, ZenleNorColorRole.TextBody, ZenleNorStateRole.Selectable, CommonEnums.ControlKind.ListRow, DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.None, DRAVOLIOInputRole.PointerOnly, DRAVOLIOFocusRole.NotFocusable),
                DRAVOLIOComponentDescriptor.Create(Of Rendering.DRAVOLIOPanelShellContract)(DRAVOLIOComponentCategory.InternalSurface, CommonEnums.SurfaceFamily.PanelShell, DRAVOLIOMaterialRole.Shell, MelneZaRole.Composite, DRAVOLIOShadowRole.Shell, DRAVOLIORadiusRole.SurfaceFamily, ZenleNorSurfaceRole.Panel, ZenleNorColorRole.TextBody, ZenleNorStateRole.Passive, CommonEnums.ControlKind.PanelShell, DRAVOLIOTypographyRole.Body, DRAVOLIOOverlayRole.None, DRAVOLIOFloatRole.None, DRAVOLIOInputRole.Passive, DRAVOLIOFocusRole.NotFocusable)}
        End Function

    End Class

End Namespace
