Imports SkiaSharp

Namespace ZenleNor.Layout
''' <summary>
''' Page, grid, flow, surface and gallery spacing in DIP. Several surface values duplicate
''' DRAVOLIOComponentSizeContractTokens and must stay equal to them.
''' </summary>
Friend NotInheritable Class DRAVOLIOApplicationLayoutSizeTokens
    Friend Const PageSpacing As Single = 14.0F
    Friend Const PageSectionSpacing As Single = 6.0F

    ''' <summary>
    ''' Horizontal page padding totals 120, while vertical padding is uneven: 16 top and 40 bottom.
    ''' </summary>
    Private Const PagePaddingLeft As Single = 60.0F
    ''' <summary>
    ''' The four padding constants are Private, so callers reach them only through PagePadding(),
    ''' which passes them in left, top, right, bottom order.
    ''' </summary>
    Private Const PagePaddingTop As Single = 16.0F
    Private Const PagePaddingRight As Single = 60.0F
    Private Const PagePaddingBottom As Single = 40.0F

    ''' <summary>
    ''' PageMaxContentWidth is 0, while the settings page has its own 720 cap, which is 60 under the
    ''' 780 preferred settings window width in DRAVOLIOApplicationSurfaceSizeTokens.
    ''' </summary>
    Friend Const PageMaxContentWidth As Single = 0.0F
    Friend Const SettingsPageMaxContentWidth As Single = 720.0F

    ''' <summary>
    ''' GridGap shares its 14 with PageSpacing and with the 14 factor of the data-grid offset below,
    ''' but each is its own literal, so changing one leaves the others as they are.
    ''' </summary>
    Friend Const GridGap As Single = 14.0F

    Friend Const FlowGap As Single = 8.0F

    Friend Const StackSpacing As Single = 10.0F
    ''' <summary>
    ''' The narrative width ranges from a 260 minimum to a 340 preferred width. At the 0.34 ratio, a
    ''' 760 surface gives 258.4, just under the 260 minimum, while a 1000 surface gives exactly 340.
    ''' </summary>
    Friend Const NarrativeSurfaceNarrativePreferredWidth As Single = 340.0F
    Friend Const NarrativeSurfaceNarrativeMinimumWidth As Single = 260.0F
    ''' <summary>
    ''' The preferred narrative width of 340 is exactly 0.34 of a 1000-wide surface, which is above
    ''' the 760 minimum split width.
    ''' </summary>
    Friend Const NarrativeSurfaceNarrativeMaxRatio As Single = 0.34F
    Friend Const NarrativeSurfaceMinimumSplitWidth As Single = 760.0F

    ''' <summary>
    ''' 67.2 and 92.4 are 3.2 and 4.4 times the same 21 used below.
    ''' </summary>
    Friend Const ControlSurfaceSelectionListHeightOffsetDip As Single = 67.200005F
    Friend Const ControlSurfaceCollectionPairHeightOffsetDip As Single = 92.4F
    ''' <summary>
    ''' These products evaluate to 113.4, 168, 168 and 126.
    ''' </summary>
    Friend Const ControlSurfaceTreeHeightOffsetDip As Single = CSng(21.0 * 5.4)
    Friend Const ControlSurfaceTileGalleryHeightOffsetDip As Single = CSng(21.0 * 8.0)
    Friend Const ControlSurfaceDocumentHeightOffsetDip As Single = CSng(21.0 * 8.0)
    Friend Const ControlSurfaceInspectorHeightOffsetDip As Single = CSng(21.0 * 6.0)
    Private Const ControlSurfaceVisualProofReservedChromeRows As Single = 5.0F
    ''' <summary>
    ''' −210 is the only negative value among the control-surface height offsets; the others range
    ''' from 63 to 168.
    ''' </summary>
    Friend Const ControlSurfaceVisualProofHeightOffsetDip As Single = -210.0F
    ''' <summary>
    ''' The product is 4.5 × 14 = 63.
    ''' </summary>
    Friend Const ControlSurfaceDataGridHeightOffsetDip As Single = CSng(4.5 * 14.0)

    ''' <summary>
    ''' Gap and outer padding are both 16 but are separate constants;
    ''' ApplicationSurfaceOuterPaddingInset reads only the outer padding.
    ''' </summary>
    Friend Const ApplicationSurfaceGap As Single = 16.0F
    Friend Const ApplicationSurfaceOuterPadding As Single = 16.0F
    Friend Const ApplicationSurfaceMinimumContentWidth As Single = 160.0F

    ''' <summary>
    ''' Side widths step 224, 280, 360: 224 is 280 × 0.8 and 360 is 280 + 80, so the three tiers do
    ''' not share one ratio.
    ''' </summary>
    Friend Const ApplicationSurfaceSideCompactWidth As Single = 224.0F
    Friend Const ApplicationSurfaceSideDefaultWidth As Single = 280.0F
    Friend Const ApplicationSurfaceSideWideWidth As Single = 360.0F
    ''' <summary>
    ''' These are the same literals as the ApplicationSurfaceBar, footer and command-background
    ''' heights in DRAVOLIOComponentSizeContractTokens: 65.1 × 0.8125 and × 1.25, and 84 × 0.8125 and ×
    ''' 1.25.
    ''' </summary>
    Friend Const ApplicationSurfaceBarCompactHeight As Single = CSng(52.893749999999997)
    Friend Const ApplicationSurfaceBarDefaultHeight As Single = CSng(65.099999999999994)
    Friend Const ApplicationSurfaceBarLargeHeight As Single = CSng(81.375)
    Friend Const ApplicationSurfaceFooterCompactHeight As Single = 68.25F
    Friend Const ApplicationSurfaceFooterDefaultHeight As Single = 84.0F
    Friend Const ApplicationSurfaceFooterLargeHeight As Single = 105.0F
    ''' <summary>
    ''' Command padding is 12 horizontal by 8 vertical, while region padding is 10 on both axes. The
    ''' inset functions below read these constants, not the copies in
    ''' DRAVOLIOComponentSizeContractTokens.
    ''' </summary>
    Friend Const ApplicationSurfaceCommandBackgroundPaddingX As Single = 12.0F
    Friend Const ApplicationSurfaceCommandBackgroundPaddingY As Single = 8.0F
    Friend Const ApplicationSurfaceRegionBackgroundPaddingX As Single = 10.0F
    Friend Const ApplicationSurfaceRegionBackgroundPaddingY As Single = 10.0F
    ''' <summary>
    ''' Command-background heights repeat this class's bar literals tier for tier (52.89375, 65.1,
    ''' 81.375), written out again rather than referring to the bar constants, so the two rows stay
    ''' equal only by hand.
    ''' </summary>
    Friend Const ApplicationSurfaceCommandBackgroundCompactHeight As Single = CSng(52.893749999999997)
    Friend Const ApplicationSurfaceCommandBackgroundDefaultHeight As Single = CSng(65.099999999999994)
    Friend Const ApplicationSurfaceCommandBackgroundLargeHeight As Single = CSng(81.375)

    ''' <summary>
    ''' Tile sizes grow with each tier, from 112×96 up to 280×220.
    ''' </summary>
    Friend Const GalleryCompactTileWidth As Single = 112.0F
    Friend Const GalleryCompactTileHeight As Single = 96.0F
    Friend Const GalleryDefaultTileWidth As Single = 144.0F
    Friend Const GalleryDefaultTileHeight As Single = 124.0F
    Friend Const GalleryLargeTileWidth As Single = 176.0F
    Friend Const GalleryLargeTileHeight As Single = 152.0F
    ''' <summary>
    ''' Compact, default and large step by 32 in width and 28 in height; preview adds 44 by 28 over
    ''' large, and hero adds 60 by 40 over preview.
    ''' </summary>
    Friend Const GalleryPreviewTileWidth As Single = 220.0F
    Friend Const GalleryPreviewTileHeight As Single = 180.0F
    Friend Const GalleryHeroTileWidth As Single = 280.0F
    Friend Const GalleryHeroTileHeight As Single = 220.0F

    ''' <summary>
    ''' The Private constructor blocks instances; every member is Const or Shared, so the class is
    ''' used only by its name.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Each call builds a new inset from the four private constants in left, top, right, bottom
    ''' order. With 60/16/60/40, swapping top and bottom would change the result, but swapping left
    ''' and right would not.
    ''' </summary>
    Friend Shared Function PagePadding() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(PagePaddingLeft, PagePaddingTop, PagePaddingRight, PagePaddingBottom)
    End Function

    ''' <summary>
    ''' Passes only the 16 outer padding to the one-argument inset constructor;
    ''' ApplicationSurfaceGap plays no part here.
    ''' </summary>
    Friend Shared Function ApplicationSurfaceOuterPaddingInset() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(ApplicationSurfaceOuterPadding)
    End Function

    ''' <summary>
    ''' X fills the first and third arguments and Y the second and fourth, the same left, top,
    ''' right, bottom order PagePadding() uses, giving 12, 8, 12, 8.
    ''' </summary>
    Friend Shared Function ApplicationSurfaceCommandBackgroundPaddingInset() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(
            DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceCommandBackgroundPaddingX,
            DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceCommandBackgroundPaddingY,
            DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceCommandBackgroundPaddingX,
            DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceCommandBackgroundPaddingY)
    End Function

    ''' <summary>
    ''' This uses the same X/Y placement as the command inset. With 10 on both axes every side is
    ''' 10, so the argument order matters only if the two values diverge.
    ''' </summary>
    Friend Shared Function ApplicationSurfaceRegionBackgroundPaddingInset() As DRAVOLIOLayoutInset
        Return New DRAVOLIOLayoutInset(
            DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceRegionBackgroundPaddingX,
            DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceRegionBackgroundPaddingY,
            DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceRegionBackgroundPaddingX,
            DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceRegionBackgroundPaddingY)
    End Function

    ''' <summary>
    ''' Each gallery function pairs one tier's width and height constants into a new SKSize, width
    ''' first. The functions hold no values of their own, so changing a tile size means editing the
    ''' constants.
    ''' </summary>
    Friend Shared Function GalleryCompactTileSize() As SKSize
        Return New SKSize(DRAVOLIOApplicationLayoutSizeTokens.GalleryCompactTileWidth, DRAVOLIOApplicationLayoutSizeTokens.GalleryCompactTileHeight)
    End Function

    Friend Shared Function GalleryDefaultTileSize() As SKSize
        Return New SKSize(DRAVOLIOApplicationLayoutSizeTokens.GalleryDefaultTileWidth, DRAVOLIOApplicationLayoutSizeTokens.GalleryDefaultTileHeight)
    End Function

    Friend Shared Function GalleryLargeTileSize() As SKSize
        Return New SKSize(DRAVOLIOApplicationLayoutSizeTokens.GalleryLargeTileWidth, DRAVOLIOApplicationLayoutSizeTokens.GalleryLargeTileHeight)
    End Function

    Friend Shared Function GalleryPreviewTileSize() As SKSize
        Return New SKSize(DRAVOLIOApplicationLayoutSizeTokens.GalleryPreviewTileWidth, DRAVOLIOApplicationLayoutSizeTokens.GalleryPreviewTileHeight)
    End Function

    Friend Shared Function GalleryHeroTileSize() As SKSize
        Return New SKSize(DRAVOLIOApplicationLayoutSizeTokens.GalleryHeroTileWidth, DRAVOLIOApplicationLayoutSizeTokens.GalleryHeroTileHeight)
    End Function
End Class
End Namespace
