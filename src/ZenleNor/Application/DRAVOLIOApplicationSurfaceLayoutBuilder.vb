' Turns a fluent configuration into the rectangles of an application surface. Callers set gaps,
' padding, region sizes, placements and background options, and attach a page builder to any of
' six regions: command bar, sidebar, sidebar footer, content, inspector and footer.
' BuildLayoutModel takes a logical viewport and a size profile and trims the reserved top bar and
' the outer padding. It then cuts the command bar and footer from either the full surface or the
' main area, and splits what remains into side, content and inspector columns. Each placed region
' becomes a region entry that pairs its bounds with its page, and optional background entries are
' recorded beside it with a style from the background registry and a material key. Every
' configuration call overwrites stored state, so the last call for a setting wins.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports SkiaSharp
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports ZenleNor.Rendering
Namespace ZenleNor.Application
''' <summary>
''' Every configuration method changes this same instance and returns Me, so calls can be chained.
''' BuildLayoutModel reads the stored state without changing it, so it can be called again for each
''' new viewport or size profile.
''' </summary>
Public NotInheritable Class DRAVOLIOApplicationSurfaceLayoutBuilder
    ''' <summary>
    ''' Region pages stay Nothing until their region method runs, and a Nothing page never produces
    ''' a region entry. The side column still exists when only the sidebar footer page is set.
    ''' </summary>
    Private _commandBarPage As DRAVOLIOApplicationLayoutPageBuilder = Nothing
    Private _sidebarPage As DRAVOLIOApplicationLayoutPageBuilder = Nothing
    Private _sidebarFooterPage As DRAVOLIOApplicationLayoutPageBuilder = Nothing
    Private _contentPage As DRAVOLIOApplicationLayoutPageBuilder = Nothing
    Private _inspectorPage As DRAVOLIOApplicationLayoutPageBuilder = Nothing
    Private _footerPage As DRAVOLIOApplicationLayoutPageBuilder = Nothing
    ''' <summary>
    ''' Supplies the visual styles for command and region backgrounds. The constructor sets it to a
    ''' non-Nothing registry, so style lookups need no null check.
    ''' </summary>
    Private ReadOnly _backgroundRegistry As DRAVOLIOApplicationSurfaceBackgroundRegistry
    ''' <summary>
    ''' Both background flags default to off, and each one also decides whether its region's content
    ''' is inset by the matching background padding.
    ''' </summary>
    Private _showCommandBackground As Boolean = False
    Private _showRegionBackgrounds As Boolean = False
    ''' <summary>
    ''' Keys start as "auto" and are replaced only by normalized values from the
    ''' With...SurfaceMaterial methods. Each background entry receives the key unchanged.
    ''' </summary>
    Private _commandBackgroundSurfaceMaterialKey As String = "auto"
    Private _regionBackgroundSurfaceMaterialKey As String = "auto"
    Private _standardChromeShell As DRAVOLIOApplicationWindowShell = Nothing
    ''' <summary>
    ''' Base insets that are not yet scaled; ScaleInset applies the size profile at layout time. The
    ''' command padding is used only while the command background is visible, and the region padding
    ''' only while region backgrounds are shown.
    ''' </summary>
    Private _commandBackgroundPadding As DRAVOLIOLayoutInset = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceCommandBackgroundPaddingInset()
    Private _regionBackgroundPadding As DRAVOLIOLayoutInset = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceRegionBackgroundPaddingInset()
    ''' <summary>
    ''' Auto lets ShouldPlaceCommandBarInMainArea decide the command bar's position from whether a
    ''' side column exists.
    ''' </summary>
    Private _commandBarPlacement As DRAVOLIOApplicationSurfaceCommandBarPlacement = DRAVOLIOApplicationSurfaceCommandBarPlacement.Auto
    Private _footerPlacement As DRAVOLIOApplicationSurfaceFooterPlacement = DRAVOLIOApplicationSurfaceFooterPlacement.FullApplicationSurfaceBottom
    ''' <summary>
    ''' Gaps are stored in base units and multiplied by the profile's GapScale in ScaleGap on every
    ''' layout. The setters keep them finite and non-negative.
    ''' </summary>
    Private _commandBodyGap As Single = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceGap
    Private _bodyFooterGap As Single = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceGap
    Private _columnGap As Single = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceGap
    Private _sidebarFooterGap As Single = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceGap
    Private _outerPadding As DRAVOLIOLayoutInset = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceOuterPaddingInset()
    ''' <summary>
    ''' Enum presets chosen here are turned into token widths and heights, scaled by the profile,
    ''' only when layout runs.
    ''' </summary>
    Private _sidebarSize As DRAVOLIOApplicationSurfaceSideSize = DRAVOLIOApplicationSurfaceSideSize.Default
    Private _inspectorSize As DRAVOLIOApplicationSurfaceSideSize = DRAVOLIOApplicationSurfaceSideSize.Default
    Private _commandBarSize As DRAVOLIOApplicationSurfaceBarSize = DRAVOLIOApplicationSurfaceBarSize.Default
    Private _footerSize As DRAVOLIOApplicationSurfaceBarSize = DRAVOLIOApplicationSurfaceBarSize.Default
    Private _sidebarFooterSize As DRAVOLIOApplicationSurfaceBarSize = DRAVOLIOApplicationSurfaceBarSize.Default
    ''' <summary>
    ''' Base width kept free for content when side columns are sized; it is multiplied by WidthScale
    ''' and reserved only when a content page exists.
    ''' </summary>
    Private _minimumContentWidth As Single = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceMinimumContentWidth

    Friend Sub New()
        Me.New(Nothing)
    End Sub

    ''' <summary>
    ''' A Nothing registry is replaced by a new default one, which keeps _backgroundRegistry
    ''' non-Nothing for the builder's whole lifetime.
    ''' </summary>
    Friend Sub New(backgroundRegistry As DRAVOLIOApplicationSurfaceBackgroundRegistry)
        _backgroundRegistry = If(backgroundRegistry, New DRAVOLIOApplicationSurfaceBackgroundRegistry())
    End Sub

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Gap(value As Single) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' The raw overload turns NaN, infinite or negative input into 0. It sets all four gaps but
        ' leaves the outer padding untouched.
        ApplyAllRegionGaps(SafeNonNegative(value))
        Return Me
    End Function

    Public Function Gap(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' The spacing token resolves to an unscaled base value; GapScale is applied later in
        ' ScaleGap.
        ApplyAllRegionGaps(DRAVOLIOLayoutSpacingResolver.ResolveBase(value))
        Return Me
    End Function

    ''' <summary>
    ''' Sets the outer padding and all four gaps in one call, overwriting any earlier Gap, Padding
    ''' or per-gap call. Call it first and then override single gaps. An undefined enum value is
    ''' treated as Comfortable.
    ''' </summary>
    Public Function Rhythm(value As DRAVOLIOApplicationSurfaceRhythm) As DRAVOLIOApplicationSurfaceLayoutBuilder
        Dim rhythmPreset = NormalizeRhythm(value)
        Select Case rhythmPreset
            Case DRAVOLIOApplicationSurfaceRhythm.Compact
                ApplyRhythm(DRAVOLIOLayoutSpacing.Small, DRAVOLIOLayoutSpacing.Small, DRAVOLIOLayoutSpacing.Small, DRAVOLIOLayoutSpacing.Small, DRAVOLIOLayoutSpacing.Small)
            Case DRAVOLIOApplicationSurfaceRhythm.Spacious
                ' Spacious uses Spacious for the padding and the command-to-body gap, and Large
                ' for the body-footer, column and sidebar-footer gaps.
                ApplyRhythm(DRAVOLIOLayoutSpacing.Spacious, DRAVOLIOLayoutSpacing.Spacious, DRAVOLIOLayoutSpacing.Large, DRAVOLIOLayoutSpacing.Large, DRAVOLIOLayoutSpacing.Large)
            Case Else
                ' Comfortable and any normalized undefined value use Large for all five settings,
                ' so this case differs from Spacious only in the padding and the command-to-body
                ' gap.
                ApplyRhythm(DRAVOLIOLayoutSpacing.Large, DRAVOLIOLayoutSpacing.Large, DRAVOLIOLayoutSpacing.Large, DRAVOLIOLayoutSpacing.Large, DRAVOLIOLayoutSpacing.Large)
        End Select

        Return Me
    End Function

    Public Function CompactRhythm() As DRAVOLIOApplicationSurfaceLayoutBuilder
        Return Rhythm(DRAVOLIOApplicationSurfaceRhythm.Compact)
    End Function

    Public Function ComfortableRhythm() As DRAVOLIOApplicationSurfaceLayoutBuilder
        Return Rhythm(DRAVOLIOApplicationSurfaceRhythm.Comfortable)
    End Function

    Public Function SpaciousRhythm() As DRAVOLIOApplicationSurfaceLayoutBuilder
        Return Rhythm(DRAVOLIOApplicationSurfaceRhythm.Spacious)
    End Function

    Public Function CommandBodyGap(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationSurfaceLayoutBuilder
        _commandBodyGap = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
        Return Me
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function CommandBodyGap(value As Single) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' The Friend raw-number overloads pass input through SafeNonNegative, so a gap can never
        ' hold NaN, infinity or a negative value.
        _commandBodyGap = SafeNonNegative(value)
        Return Me
    End Function

    Public Function BodyFooterGap(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationSurfaceLayoutBuilder
        _bodyFooterGap = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
        Return Me
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function BodyFooterGap(value As Single) As DRAVOLIOApplicationSurfaceLayoutBuilder
        _bodyFooterGap = SafeNonNegative(value)
        Return Me
    End Function

    Public Function ColumnGap(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationSurfaceLayoutBuilder
        _columnGap = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
        Return Me
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function ColumnGap(value As Single) As DRAVOLIOApplicationSurfaceLayoutBuilder
        _columnGap = SafeNonNegative(value)
        Return Me
    End Function

    Public Function SidebarFooterGap(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationSurfaceLayoutBuilder
        _sidebarFooterGap = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
        Return Me
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function SidebarFooterGap(value As Single) As DRAVOLIOApplicationSurfaceLayoutBuilder
        _sidebarFooterGap = SafeNonNegative(value)
        Return Me
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Padding(all As Single) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' The same base inset goes on all four sides. ResolveOuterPadding multiplies each side by
        ' GapScale at layout time and zeroes the top side when a chrome shell is reserved.
        _outerPadding = New DRAVOLIOLayoutInset(all)
        Return Me
    End Function

    Public Function Padding(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' ResolveInsetBase turns the spacing token into a base inset; scaling by the profile
        ' happens only during layout.
        _outerPadding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(value)
        Return Me
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Padding(left As Single, top As Single, right As Single, bottom As Single) As DRAVOLIOApplicationSurfaceLayoutBuilder
        _outerPadding = New DRAVOLIOLayoutInset(left, top, right, bottom)
        Return Me
    End Function

    Public Function SidebarSize(size As DRAVOLIOApplicationSurfaceSideSize) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' The sidebar and the inspector share the side-size presets and width tokens. An undefined
        ' value becomes Default before it is stored.
        _sidebarSize = NormalizeSidebarSize(size)
        Return Me
    End Function

    Public Function InspectorSize(size As DRAVOLIOApplicationSurfaceSideSize) As DRAVOLIOApplicationSurfaceLayoutBuilder
        _inspectorSize = NormalizeSidebarSize(size)
        Return Me
    End Function

    Public Function CommandBarSize(size As DRAVOLIOApplicationSurfaceBarSize) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' This one preset selects both the plain bar height and, when the command background is
        ' shown, the taller command background height used in ResolveCommandBarHeight.
        _commandBarSize = NormalizeBarSize(size)
        Return Me
    End Function

    Public Function FooterSize(size As DRAVOLIOApplicationSurfaceBarSize) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' The footer uses its own footer height tokens, while the sidebar footer below uses the
        ' general bar height tokens.
        _footerSize = NormalizeBarSize(size)
        Return Me
    End Function

    Public Function SidebarFooterSize(size As DRAVOLIOApplicationSurfaceBarSize) As DRAVOLIOApplicationSurfaceLayoutBuilder
        _sidebarFooterSize = NormalizeBarSize(size)
        Return Me
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function MinimumContentWidth(value As Single) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' Stored unscaled and sanitized. It only makes side columns shrink; it is not a clamp on
        ' the content rectangle.
        _minimumContentWidth = SafeNonNegative(value)
        Return Me
    End Function

    Public Function ShowCommandBackground(visible As Boolean) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' The effect applies only while a command bar page exists. It can raise the command bar's
        ' height and makes the page sit padded and vertically centered inside the background.
        _showCommandBackground = visible
        Return Me
    End Function

    Public Function ShowRegionBackgrounds(visible As Boolean) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' Covers the sidebar column, content, inspector and footer regions, but never the command
        ' bar, which has its own flag.
        _showRegionBackgrounds = visible
        Return Me
    End Function

    Public Function WithCommandBackgroundSurfaceMaterial(materialKey As String) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' The key is normalized before storing, and the command background entry carries it as it
        ' is.
        _commandBackgroundSurfaceMaterialKey = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey)
        Return Me
    End Function

    Public Function WithRegionBackgroundSurfaceMaterial(materialKey As String) As DRAVOLIOApplicationSurfaceLayoutBuilder
        _regionBackgroundSurfaceMaterialKey = DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(materialKey)
        Return Me
    End Function

    Public Function ReserveStandardTopBar(shell As DRAVOLIOApplicationWindowShell) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' A Nothing shell is rejected at once. A shell does two things at layout: it moves the
        ' viewport top down by its content top, and it zeroes the top outer padding.
        If shell Is Nothing Then
            Throw New ArgumentNullException(NameOf(shell))
        End If

        _standardChromeShell = shell
        Return Me
    End Function

    Public Function ApplicationChrome(shell As DRAVOLIOApplicationWindowShell) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' Alias of ReserveStandardTopBar, with the same validation and effects.
        Return ReserveStandardTopBar(shell)
    End Function

    Public Function CommandBarPlacement(placement As DRAVOLIOApplicationSurfaceCommandBarPlacement) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' An undefined placement value falls back to Auto.
        _commandBarPlacement = NormalizeCommandBarPlacement(placement)
        Return Me
    End Function

    Public Function CommandBarFullApplicationSurfaceTop() As DRAVOLIOApplicationSurfaceLayoutBuilder
        Return CommandBarPlacement(DRAVOLIOApplicationSurfaceCommandBarPlacement.FullApplicationSurfaceTop)
    End Function

    Public Function CommandBarMainAreaTop() As DRAVOLIOApplicationSurfaceLayoutBuilder
        Return CommandBarPlacement(DRAVOLIOApplicationSurfaceCommandBarPlacement.MainAreaTop)
    End Function

    Public Function FooterPlacement(placement As DRAVOLIOApplicationSurfaceFooterPlacement) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' An undefined placement value falls back to FullApplicationSurfaceBottom.
        _footerPlacement = NormalizeFooterPlacement(placement)
        Return Me
    End Function

    Public Function FooterFullApplicationSurfaceBottom() As DRAVOLIOApplicationSurfaceLayoutBuilder
        Return FooterPlacement(DRAVOLIOApplicationSurfaceFooterPlacement.FullApplicationSurfaceBottom)
    End Function

    Public Function FooterMainAreaBottom() As DRAVOLIOApplicationSurfaceLayoutBuilder
        Return FooterPlacement(DRAVOLIOApplicationSurfaceFooterPlacement.MainAreaBottom)
    End Function

    Public Function CommandBar(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' Each region method builds a fresh page and replaces any earlier one, so calling it twice
        ' keeps only the second page. If buildAction throws, the field keeps its previous value.
        _commandBarPage = CreateRegionPage(buildAction)
        Return Me
    End Function

    Public Function Sidebar(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
        _sidebarPage = CreateRegionPage(buildAction)
        Return Me
    End Function

    Public Function Sidebar(size As DRAVOLIOApplicationSurfaceSideSize, buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' Stores the normalized size and then builds the page, just as calling SidebarSize and
        ' then Sidebar would.
        _sidebarSize = NormalizeSidebarSize(size)
        _sidebarPage = CreateRegionPage(buildAction)
        Return Me
    End Function

    Public Function Navigation(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' Navigation and LeftSide are aliases that fill the same sidebar slot as Sidebar.
        Return Sidebar(buildAction)
    End Function

    Public Function Navigation(size As DRAVOLIOApplicationSurfaceSideSize, buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
        Return Sidebar(size, buildAction)
    End Function

    Public Function LeftSide(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
        Return Sidebar(buildAction)
    End Function

    Public Function LeftSide(size As DRAVOLIOApplicationSurfaceSideSize, buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
        Return Sidebar(size, buildAction)
    End Function

    Public Function SidebarFooter(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' A sidebar footer alone is enough to create the side column, even when no sidebar page is
        ' set.
        _sidebarFooterPage = CreateRegionPage(buildAction)
        Return Me
    End Function

    Public Function Content(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
        _contentPage = CreateRegionPage(buildAction)
        Return Me
    End Function

    Public Function Workspace(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' Workspace and MainContent fill the same content slot, so the last of these calls wins.
        Return Content(buildAction)
    End Function

    Public Function MainContent(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
        Return Content(buildAction)
    End Function

    Public Function Inspector(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
        _inspectorPage = CreateRegionPage(buildAction)
        Return Me
    End Function

    Public Function Inspector(size As DRAVOLIOApplicationSurfaceSideSize, buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
        _inspectorSize = NormalizeSidebarSize(size)
        _inspectorPage = CreateRegionPage(buildAction)
        Return Me
    End Function

    Public Function RightSide(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
        ' RightSide is an alias of Inspector, with the same size handling.
        Return Inspector(buildAction)
    End Function

    Public Function RightSide(size As DRAVOLIOApplicationSurfaceSideSize, buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
        Return Inspector(size, buildAction)
    End Function

    Public Function Footer(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationSurfaceLayoutBuilder
        _footerPage = CreateRegionPage(buildAction)
        Return Me
    End Function

    Friend Sub CollectControls(target As IList(Of DRAVOLIOControlBase))
        ' A Nothing target is ignored instead of raising an error.
        If target Is Nothing Then
            Return
        End If

        ' Controls are appended in a fixed region order: command bar, sidebar, sidebar footer,
        ' content, inspector, footer. Regions without a page add nothing. This happens whether or
        ' not the region would fit in a given viewport.
        CollectPageControls(_commandBarPage, target)
        CollectPageControls(_sidebarPage, target)
        CollectPageControls(_sidebarFooterPage, target)
        CollectPageControls(_contentPage, target)
        CollectPageControls(_inspectorPage, target)
        CollectPageControls(_footerPage, target)
    End Sub

    Friend Function BuildRegionEntries(viewportLogical As SKRect, sizeProfile As DRAVOLIOSizeProfile) As IReadOnlyList(Of DRAVOLIOApplicationLayoutRegionEntry)
        ' Runs the full layout and throws away the background entries.
        Return BuildLayoutModel(viewportLogical, sizeProfile).RegionEntries
    End Function

    Friend Function BuildLayoutModel(viewportLogical As SKRect, sizeProfile As DRAVOLIOSizeProfile) As DRAVOLIOApplicationSurfaceLayoutModel
        Dim entries As New List(Of DRAVOLIOApplicationLayoutRegionEntry)()
        Dim backgroundEntries As New List(Of DRAVOLIOApplicationSurfaceBackgroundEntry)()
        ' A viewport at most 1 logical unit wide or high gives an empty model rather than Nothing.
        ' Callers can therefore always read both lists.
        If viewportLogical.IsEmpty OrElse viewportLogical.Width <= 1.0F OrElse viewportLogical.Height <= 1.0F Then
            Return New DRAVOLIOApplicationSurfaceLayoutModel(entries, backgroundEntries)
        End If

        ' The normalized profile is passed to every helper below, and several helpers normalize it
        ' again.
        Dim profile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
        Dim scaledCommandBodyGap = ResolveCommandBodyGap(profile)
        Dim scaledBodyFooterGap = ResolveBodyFooterGap(profile)
        Dim scaledColumnGap = ResolveColumnGap(profile)
        Dim scaledSidebarFooterGap = ResolveSidebarFooterGap(profile)
        ' The reserved top bar is removed first and the outer padding applied inside it. The two
        ' do not add up at the top, because ResolveOuterPadding drops the top padding whenever a
        ' shell is set.
        Dim applicationSurfaceContentViewport = ResolveApplicationSurfaceContentViewport(viewportLogical)
        ' Example: a 0,0–1200,800 viewport with a 40 reserved top and 16 padding on the other
        ' sides gives 16,40–1184,784.
        Dim contentViewport = DRAVOLIOLayoutInset.ApplyInside(applicationSurfaceContentViewport, ResolveOuterPadding(profile))
        If contentViewport.IsEmpty OrElse contentViewport.Width <= 1.0F OrElse contentViewport.Height <= 1.0F Then
            Return New DRAVOLIOApplicationSurfaceLayoutModel(entries, backgroundEntries)
        End If

        Dim bodyBounds = contentViewport
        ' The placements are decided once here. Only full-surface bars are cut in this method;
        ' main-area bars are left to AddBodyRegions.
        Dim commandInMainArea = ShouldPlaceCommandBarInMainArea()
        Dim footerInMainArea = ShouldPlaceFooterInMainArea()
        If _commandBarPage IsNot Nothing AndAlso Not commandInMainArea Then
            ' The command height is clamped to the space available and taken from the top first,
            ' so on a small viewport the command bar gets its space before the footer.
            Dim commandHeight = Math.Min(ResolveCommandBarHeight(_commandBarSize, profile), bodyBounds.Height)
            If commandHeight > 0.0F Then
                Dim commandBounds As New SKRect(bodyBounds.Left, bodyBounds.Top, bodyBounds.Right, bodyBounds.Top + commandHeight)
                AddCommandRegion(entries, backgroundEntries, commandBounds, profile)
                ' The body starts below the bar plus the gap. MoveTop never goes past the bottom,
                ' so the body can collapse to zero height but never invert.
                bodyBounds = MoveTop(bodyBounds, commandHeight + scaledCommandBodyGap)
            End If
        End If

        ' The full-surface footer is cut from the bottom of what the command bar left. It is
        ' skipped once no height remains.
        If _footerPage IsNot Nothing AndAlso Not footerInMainArea AndAlso bodyBounds.Height > 0.0F Then
            Dim footerHeight = Math.Min(ResolveFooterHeight(_footerSize, profile), bodyBounds.Height)
            If footerHeight > 0.0F Then
                Dim footerBounds As New SKRect(bodyBounds.Left, bodyBounds.Bottom - footerHeight, bodyBounds.Right, bodyBounds.Bottom)
                AddSurfaceRegion(entries, backgroundEntries, footerBounds, _footerPage, profile)
                bodyBounds = MoveBottom(bodyBounds, footerHeight + scaledBodyFooterGap)
            End If
        End If

        ' Too little space left for columns; the model keeps whatever bars were already added.
        If bodyBounds.IsEmpty OrElse bodyBounds.Width <= 1.0F OrElse bodyBounds.Height <= 1.0F Then
            Return New DRAVOLIOApplicationSurfaceLayoutModel(entries, backgroundEntries)
        End If

        ' The scaled gaps are passed on so that main-area bars use the same spacing as
        ' full-surface bars.
        AddBodyRegions(entries, backgroundEntries, bodyBounds, profile, commandInMainArea, scaledCommandBodyGap, scaledBodyFooterGap, scaledColumnGap, scaledSidebarFooterGap, footerInMainArea)
        Return New DRAVOLIOApplicationSurfaceLayoutModel(entries, backgroundEntries)
    End Function

    Private Sub AddBodyRegions(entries As IList(Of DRAVOLIOApplicationLayoutRegionEntry), backgroundEntries As IList(Of DRAVOLIOApplicationSurfaceBackgroundEntry), bodyBounds As SKRect, profile As DRAVOLIOSizeProfile, commandInMainArea As Boolean, scaledCommandBodyGap As Single, scaledBodyFooterGap As Single, scaledColumnGap As Single, scaledSidebarFooterGap As Single, footerInMainArea As Boolean)
        ' The column count sets how many column gaps are subtracted; for example, three columns
        ' need two gaps.
        Dim hasSide = _sidebarPage IsNot Nothing OrElse _sidebarFooterPage IsNot Nothing
        Dim hasContent = _contentPage IsNot Nothing
        Dim hasInspector = _inspectorPage IsNot Nothing
        Dim columnCount As Integer = If(hasSide, 1, 0) + If(hasContent, 1, 0) + If(hasInspector, 1, 0)
        ' With no column pages, a main-area command bar fills the whole body. A footer placed in
        ' the main area gets no region in this case.
        If columnCount <= 0 Then
            If commandInMainArea AndAlso _commandBarPage IsNot Nothing Then
                AddCommandRegion(entries, backgroundEntries, bodyBounds, profile)
            End If

            Return
        End If

        Dim totalColumnGap = scaledColumnGap * Math.Max(0, columnCount - 1)
        ' Content's minimum is reserved only when a content page exists, and it is scaled by
        ' WidthScale like the side widths.
        Dim requiredContentWidth = If(hasContent, _minimumContentWidth * profile.WidthScale, 0.0F)
        Dim requestedSidebarWidth = If(hasSide, ResolveSidebarWidth(_sidebarSize, profile), 0.0F)
        Dim requestedInspectorWidth = If(hasInspector, ResolveSidebarWidth(_inspectorSize, profile), 0.0F)
        ' Example: body 1000, column gap 16, three columns and a required content width of 600
        ' leave a budget of 1000 − 32 − 600 = 368 for the sidebar and inspector together.
        Dim sideColumnsWidthBudget As Single = Math.Max(0.0F, bodyBounds.Width - totalColumnGap - requiredContentWidth)
        Dim requestedSideColumnsWidth = requestedSidebarWidth + requestedInspectorWidth
        Dim sideColumnsWidthScale As Single = 1.0F
        ' Both side columns shrink by one shared factor, which keeps their ratio. Requested widths
        ' of 240 and 320 against a budget of 368 give a factor of about 0.657, so 157.7 and 210.3.
        ' A zero budget shrinks both to 0.
        If requestedSideColumnsWidth > sideColumnsWidthBudget AndAlso requestedSideColumnsWidth > 0.0F Then
            sideColumnsWidthScale = Math.Max(0.0F, sideColumnsWidthBudget / requestedSideColumnsWidth)
        End If
        Dim sidebarWidth = requestedSidebarWidth * sideColumnsWidthScale
        Dim inspectorWidth = requestedInspectorWidth * sideColumnsWidthScale
        Dim cursorLeft = bodyBounds.Left
        ' A sidebar shrunk to zero width is left out, and its column gap is not spent, so content
        ' then starts at the body's left edge.
        If hasSide AndAlso sidebarWidth > 0.0F Then
            Dim sidebarRect As New SKRect(cursorLeft, bodyBounds.Top, cursorLeft + sidebarWidth, bodyBounds.Bottom)
            AddSidebarRegions(entries, backgroundEntries, sidebarRect, profile, scaledSidebarFooterGap)
            cursorLeft = sidebarRect.Right + scaledColumnGap
        End If

        ' Content and inspector share the area from the cursor to the body's right edge. Main-area
        ' bars span this whole width but never reach over the sidebar, which keeps the full body
        ' height.
        Dim contentAndInspectorRect As New SKRect(cursorLeft, bodyBounds.Top, bodyBounds.Right, bodyBounds.Bottom)
        If contentAndInspectorRect.IsEmpty OrElse contentAndInspectorRect.Width <= 0.0F OrElse contentAndInspectorRect.Height <= 0.0F Then
            Return
        End If

        Dim contentAndInspectorBounds = contentAndInspectorRect
        ' A main-area command bar is cut from the top of the content-and-inspector area, using the
        ' same height rules as the full-surface bar.
        If commandInMainArea AndAlso _commandBarPage IsNot Nothing Then
            Dim commandHeight = Math.Min(ResolveCommandBarHeight(_commandBarSize, profile), contentAndInspectorRect.Height)
            If commandHeight > 0.0F Then
                Dim commandBounds As New SKRect(contentAndInspectorRect.Left, contentAndInspectorRect.Top, contentAndInspectorRect.Right, contentAndInspectorRect.Top + commandHeight)
                AddCommandRegion(entries, backgroundEntries, commandBounds, profile)
                contentAndInspectorBounds = MoveTop(contentAndInspectorRect, commandHeight + scaledCommandBodyGap)
            End If
        End If

        If contentAndInspectorBounds.IsEmpty OrElse contentAndInspectorBounds.Width <= 0.0F OrElse contentAndInspectorBounds.Height <= 0.0F Then
            Return
        End If

        ' A main-area footer is cut from the bottom of what the command bar left, so above both
        ' content and inspector.
        If footerInMainArea AndAlso _footerPage IsNot Nothing AndAlso contentAndInspectorBounds.Height > 0.0F Then
            Dim footerHeight = Math.Min(ResolveFooterHeight(_footerSize, profile), contentAndInspectorBounds.Height)
            If footerHeight > 0.0F Then
                Dim footerBounds As New SKRect(contentAndInspectorBounds.Left, contentAndInspectorBounds.Bottom - footerHeight, contentAndInspectorBounds.Right, contentAndInspectorBounds.Bottom)
                AddSurfaceRegion(entries, backgroundEntries, footerBounds, _footerPage, profile)
                contentAndInspectorBounds = MoveBottom(contentAndInspectorBounds, footerHeight + scaledBodyFooterGap)
            End If
        End If

        If contentAndInspectorBounds.IsEmpty OrElse contentAndInspectorBounds.Width <= 0.0F OrElse contentAndInspectorBounds.Height <= 0.0F Then
            Return
        End If

        ' The inspector is pinned to the right edge at its scaled width. Content gets whatever
        ' lies to its left, less one column gap.
        Dim inspectorBounds = SKRect.Empty
        If hasInspector AndAlso inspectorWidth > 0.0F Then
            inspectorBounds = New SKRect(contentAndInspectorBounds.Right - inspectorWidth, contentAndInspectorBounds.Top, contentAndInspectorBounds.Right, contentAndInspectorBounds.Bottom)
        End If

        If hasContent Then
            ' Math.Max keeps content's right edge at or beyond its left edge. When the inspector
            ' and gap fill the area, content gets zero width and AddSurfaceRegion skips it rather
            ' than receiving an inverted rectangle.
            Dim contentBounds As New SKRect(contentAndInspectorBounds.Left, contentAndInspectorBounds.Top, Math.Max(contentAndInspectorBounds.Left, If(hasInspector AndAlso inspectorWidth > 0.0F, inspectorBounds.Left - scaledColumnGap, contentAndInspectorBounds.Right)), contentAndInspectorBounds.Bottom)
            AddSurfaceRegion(entries, backgroundEntries, contentBounds, _contentPage, profile)
        End If

        If hasInspector AndAlso inspectorWidth > 0.0F Then
            AddSurfaceRegion(entries, backgroundEntries, inspectorBounds, _inspectorPage, profile)
        End If
    End Sub

    Private Sub AddCommandRegion(entries As IList(Of DRAVOLIOApplicationLayoutRegionEntry),
    backgroundEntries As IList(Of DRAVOLIOApplicationSurfaceBackgroundEntry),
    commandBounds As SKRect,
    profile As DRAVOLIOSizeProfile)
        ' Bounds with no area add neither a background nor a region entry.
        If commandBounds.IsEmpty OrElse commandBounds.Width <= 0.0F OrElse commandBounds.Height <= 0.0F Then
            Return
        End If

        Dim commandContentBounds = commandBounds
        ' With its background visible, the command bar's background fills the full bounds, and the
        ' page is padded and vertically centered inside. Otherwise the page fills the bounds
        ' directly, since region backgrounds never apply here.
        If IsCommandBackgroundVisible() Then
            Dim commandBackgroundVisualStyle = ResolveCommandBackgroundVisualStyle()
            AddBackground(backgroundEntries, commandBounds, commandBackgroundVisualStyle, _commandBackgroundSurfaceMaterialKey)
            commandContentBounds = ResolveCommandRegionContentBounds(commandBounds, profile, _commandBarPage)
        End If

        AddRegion(entries, commandContentBounds, _commandBarPage)
    End Sub

    Private Sub AddSidebarRegions(entries As IList(Of DRAVOLIOApplicationLayoutRegionEntry),
                                  backgroundEntries As IList(Of DRAVOLIOApplicationSurfaceBackgroundEntry),
                                  sidebarRect As SKRect,
                                  profile As DRAVOLIOSizeProfile,
                                  scaledSidebarFooterGap As Single)
        If sidebarRect.IsEmpty OrElse sidebarRect.Width <= 0.0F OrElse sidebarRect.Height <= 0.0F Then
            Return
        End If

        ' One region background covers the whole side column, including the sidebar footer. Both
        ' pages share the same padded content bounds.
        AddApplicationSurfaceRegionBackground(backgroundEntries, sidebarRect)
        Dim sidebarContent = ResolveRegionContentBounds(sidebarRect, profile)

        If _sidebarFooterPage Is Nothing Then
            AddRegion(entries, sidebarContent, _sidebarPage)
            Return
        End If

        ' The footer height comes from the general bar tokens and is clamped to the padded sidebar
        ' height, so the footer can take the whole column.
        Dim footerHeight = Math.Min(ResolveBarHeight(_sidebarFooterSize, profile), sidebarContent.Height)

        Dim footerBounds As New SKRect(sidebarContent.Left, sidebarContent.Bottom - footerHeight, sidebarContent.Right, sidebarContent.Bottom)
        ' Example: padded sidebar 0–500, footer height 48 and gap 8 give a footer at 452–500 and a
        ' sidebar page at 0–444. Clamping to the top gives the sidebar page zero height when the
        ' footer fills the column, and AddRegion then drops it.
        Dim sidebarTop = Math.Max(sidebarContent.Top, footerBounds.Top - scaledSidebarFooterGap)
        If _sidebarPage IsNot Nothing Then
            AddRegion(entries, New SKRect(sidebarContent.Left, sidebarContent.Top, sidebarContent.Right, sidebarTop), _sidebarPage)
        End If

        AddRegion(entries, footerBounds, _sidebarFooterPage)
    End Sub

    Private Function IsCommandBackgroundVisible() As Boolean
        ' Both conditions are needed: the flag alone adds no background and no extra height when
        ' there is no command page.
        Return _showCommandBackground AndAlso _commandBarPage IsNot Nothing
    End Function

    Private Function IsRegionBackgroundVisible() As Boolean
        Return _showRegionBackgrounds
    End Function

    ''' <summary>
    ''' The same ≤1 threshold as BuildLayoutModel; such viewports are returned unchanged.
    ''' </summary>
    Private Function ResolveApplicationSurfaceContentViewport(viewportLogical As SKRect) As SKRect
        If viewportLogical.IsEmpty OrElse viewportLogical.Width <= 1.0F OrElse viewportLogical.Height <= 1.0F Then
            Return viewportLogical
        End If

        Dim reservedTopInset = ResolveReservedTopBarInset()
        If reservedTopInset <= 0.0F Then
            Return viewportLogical
        End If

        ' The new top is clamped to the bottom, so a reserved inset taller than the viewport
        ' leaves a zero-height viewport instead of an inverted one.
        Dim safeTop = Math.Min(viewportLogical.Bottom, viewportLogical.Top + reservedTopInset)
        Return New SKRect(viewportLogical.Left, safeTop, viewportLogical.Right, viewportLogical.Bottom)
    End Function

    Private Function ResolveReservedTopBarInset() As Single
        If _standardChromeShell Is Nothing Then
            Return 0.0F
        End If

        ' An exception from the shell property goes to the silencer under the DiagnosticOnly
        ' category, and layout continues with no reservation. A NaN, infinite or negative top also
        ' becomes 0.
        Try
            Return SafeNonNegative(_standardChromeShell.StandardContentTopLogical)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "Application.Controls.LayoutApplicationSurface.ResolveStandardTopBar", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, NameOf(ResolveReservedTopBarInset))
            Return 0.0F
        End Try
    End Function

    Private Function ResolveCommandBackgroundVisualStyle() As DRAVOLIOCardVisualStyle
        Return _backgroundRegistry.CommandBackgroundVisualStyle
    End Function

    Private Function ResolveRegionBackgroundVisualStyle() As DRAVOLIOCardVisualStyle
        Return _backgroundRegistry.RegionBackgroundVisualStyle
    End Function

    Private Sub AddApplicationSurfaceRegionBackground(entries As IList(Of DRAVOLIOApplicationSurfaceBackgroundEntry),
                                                     bounds As SKRect)
        ' The same flag gates ResolveRegionContentBounds, so a region is inset only when its
        ' background is drawn.
        If Not IsRegionBackgroundVisible() Then
            Return
        End If

        AddBackground(entries, bounds, ResolveRegionBackgroundVisualStyle(), _regionBackgroundSurfaceMaterialKey)
    End Sub

    ''' <summary>
    ''' Used for content, inspector and footer in both placements. The background covers the full
    ''' bounds and the page gets the padded bounds.
    ''' </summary>
    Private Sub AddSurfaceRegion(entries As IList(Of DRAVOLIOApplicationLayoutRegionEntry), backgroundEntries As IList(Of DRAVOLIOApplicationSurfaceBackgroundEntry), bounds As SKRect, page As DRAVOLIOApplicationLayoutPageBuilder, profile As DRAVOLIOSizeProfile)
        If bounds.IsEmpty OrElse bounds.Width <= 0.0F OrElse bounds.Height <= 0.0F Then
            Return
        End If

        AddApplicationSurfaceRegionBackground(backgroundEntries, bounds)
        AddRegion(entries, ResolveRegionContentBounds(bounds, profile), page)
    End Sub

    Private Function ResolveCommandRegionContentBounds(commandBounds As SKRect, profile As DRAVOLIOSizeProfile, commandPage As DRAVOLIOApplicationLayoutPageBuilder) As SKRect
        Dim paddingInset = DRAVOLIOLayoutSpacingResolver.ScaleInset(_commandBackgroundPadding, profile)
        Dim contentBounds = DRAVOLIOLayoutInset.ApplyInside(commandBounds, paddingInset)
        ' If the padding leaves 1 unit or less, the page uses the unpadded command bounds, so it
        ' still gets space.
        If contentBounds.IsEmpty OrElse contentBounds.Width <= 1.0F OrElse contentBounds.Height <= 1.0F Then
            Return commandBounds
        End If

        Dim desiredHeight = MeasureCommandPageDesiredHeight(commandPage, contentBounds, profile)
        ' A desired height of 0 means nothing usable was measured, and a height that reaches the
        ' padded height leaves nothing to center. Either way the page fills the padded area.
        If desiredHeight <= 0.0F OrElse desiredHeight >= contentBounds.Height Then
            Return contentBounds
        End If

        ' Centers vertically: a padded height of 40 and a desired height of 24 put the page 8
        ' below the padded top, spanning 24.
        Dim top = contentBounds.Top + (contentBounds.Height - desiredHeight) / 2.0F
        Return New SKRect(contentBounds.Left, top, contentBounds.Right, top + desiredHeight)
    End Function

    Private Shared Function MeasureCommandPageDesiredHeight(commandPage As DRAVOLIOApplicationLayoutPageBuilder, contentBounds As SKRect, profile As DRAVOLIOSizeProfile) As Single
        If commandPage Is Nothing OrElse contentBounds.IsEmpty OrElse contentBounds.Width <= 1.0F OrElse contentBounds.Height <= 1.0F Then
            Return 0.0F
        End If

        ' The page's node tree is rebuilt and measured with a new engine on every layout pass.
        ' Measuring uses the padded bounds and a scale of 1.0, and the other gateway and context
        ' arguments are passed as Nothing.
        Dim rootNode = commandPage.BuildNode(profile)
        If rootNode Is Nothing Then
            Return 0.0F
        End If

        Dim sizeProfile = DRAVOLIOSizeProfile.Normalize(profile)
        Dim sizeIntegration = DRAVOLIOSizeLayoutIntegrationGateway.Create(Nothing, sizeProfile, 1.0F, Nothing)
        Dim layoutContext As New DRAVOLIOLayoutContext(contentBounds, sizeIntegration, Nothing)
        Dim engine As New DRAVOLIOLayoutEngine()
        Dim desiredSize = engine.Measure(rootNode, layoutContext)
        Dim totalHeight = desiredSize.Height
        ' NaN, infinite or non-positive measurements become 0, which makes the caller fall back to
        ' the full padded bounds.
        If Single.IsNaN(totalHeight) OrElse Single.IsInfinity(totalHeight) OrElse totalHeight <= 0.0F Then
            Return 0.0F
        End If

        Return Math.Min(totalHeight, contentBounds.Height)
    End Function

    Private Function ResolveRegionContentBounds(regionBounds As SKRect, profile As DRAVOLIOSizeProfile) As SKRect
        If Not IsRegionBackgroundVisible() Then
            Return regionBounds
        End If

        Dim paddingInset = DRAVOLIOLayoutSpacingResolver.ScaleInset(_regionBackgroundPadding, profile)
        Dim contentBounds = DRAVOLIOLayoutInset.ApplyInside(regionBounds, paddingInset)
        ' Padding that would leave 1 unit or less is ignored, so a narrow region keeps its full
        ' bounds instead of vanishing.
        If contentBounds.IsEmpty OrElse contentBounds.Width <= 1.0F OrElse contentBounds.Height <= 1.0F Then
            Return regionBounds
        End If

        Return contentBounds
    End Function

    Private Shared Sub AddBackground(entries As IList(Of DRAVOLIOApplicationSurfaceBackgroundEntry), bounds As SKRect, visualStyle As DRAVOLIOCardVisualStyle, Optional surfaceMaterialKey As String = Nothing)
        ' Zero-area backgrounds are never recorded, so the model's consumers only see entries with
        ' positive size.
        If entries Is Nothing OrElse bounds.IsEmpty OrElse bounds.Width <= 0.0F OrElse bounds.Height <= 0.0F Then
            Return
        End If

        entries.Add(New DRAVOLIOApplicationSurfaceBackgroundEntry(bounds, visualStyle, surfaceMaterialKey))
    End Sub

    Private Shared Sub AddRegion(entries As IList(Of DRAVOLIOApplicationLayoutRegionEntry), bounds As SKRect, page As DRAVOLIOApplicationLayoutPageBuilder)
        ' The page check lets callers pass regions whose page may be Nothing; such regions are
        ' silently left out.
        If entries Is Nothing OrElse page Is Nothing OrElse bounds.IsEmpty OrElse bounds.Width <= 0.0F OrElse bounds.Height <= 0.0F Then
            Return
        End If

        entries.Add(New DRAVOLIOApplicationLayoutRegionEntry(bounds, page))
    End Sub

    Private Shared Function CreateRegionPage(buildAction As Action(Of DRAVOLIOApplicationLayoutPageBuilder)) As DRAVOLIOApplicationLayoutPageBuilder
        If buildAction Is Nothing Then
            Throw New ArgumentNullException(NameOf(buildAction))
        End If

        Dim builder As New DRAVOLIOApplicationLayoutPageBuilder()
        ' These defaults are set before buildAction runs, so the action can override them. The
        ' action runs now, during configuration, not at layout time.
        builder.Padding(DRAVOLIOLayoutSpacing.None).Spacing(DRAVOLIOLayoutSpacing.Small)
        buildAction(builder)
        Return builder
    End Function

    Private Shared Sub CollectPageControls(page As DRAVOLIOApplicationLayoutPageBuilder, target As IList(Of DRAVOLIOControlBase))
        If page Is Nothing OrElse target Is Nothing Then
            Return
        End If

        page.CollectControls(target)
    End Sub

    Private Function ResolveCommandBodyGap(profile As DRAVOLIOSizeProfile) As Single
        Return ScaleGap(_commandBodyGap, profile)
    End Function

    Private Function ResolveBodyFooterGap(profile As DRAVOLIOSizeProfile) As Single
        Return ScaleGap(_bodyFooterGap, profile)
    End Function

    Private Function ResolveColumnGap(profile As DRAVOLIOSizeProfile) As Single
        Return ScaleGap(_columnGap, profile)
    End Function

    Private Function ResolveSidebarFooterGap(profile As DRAVOLIOSizeProfile) As Single
        Return ScaleGap(_sidebarFooterGap, profile)
    End Function

    ''' <summary>
    ''' Example: a base gap of 12 with a GapScale of 1.25 resolves to 15. Sanitizing again protects
    ''' against values that were stored unscaled.
    ''' </summary>
    Private Shared Function ScaleGap(value As Single, profile As DRAVOLIOSizeProfile) As Single
        Return SafeNonNegative(value) * DRAVOLIOSizeProfile.Normalize(profile).GapScale
    End Function

    Private Sub ApplyAllRegionGaps(baseGap As Single)
        ' Sanitized here as well, so the spacing overload of Gap cannot store NaN or a negative
        ' value either.
        Dim safeGap = SafeNonNegative(baseGap)
        _commandBodyGap = safeGap
        _bodyFooterGap = safeGap
        _columnGap = safeGap
        _sidebarFooterGap = safeGap
    End Sub

    ''' <summary>
    ''' Argument order is padding, command-to-body gap, body-to-footer gap, column gap,
    ''' sidebar-footer gap. Rhythm relies on this order.
    ''' </summary>
    Private Sub ApplyRhythm(outerPadding As DRAVOLIOLayoutSpacing, commandBodyGapSpacing As DRAVOLIOLayoutSpacing, bodyFooterGapSpacing As DRAVOLIOLayoutSpacing, columnGapSpacing As DRAVOLIOLayoutSpacing, sidebarFooterGapSpacing As DRAVOLIOLayoutSpacing)
        _outerPadding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(outerPadding)
        _commandBodyGap = DRAVOLIOLayoutSpacingResolver.ResolveBase(commandBodyGapSpacing)
        _bodyFooterGap = DRAVOLIOLayoutSpacingResolver.ResolveBase(bodyFooterGapSpacing)
        _columnGap = DRAVOLIOLayoutSpacingResolver.ResolveBase(columnGapSpacing)
        _sidebarFooterGap = DRAVOLIOLayoutSpacingResolver.ResolveBase(sidebarFooterGapSpacing)
    End Sub

    Private Function ResolveOuterPadding(profile As DRAVOLIOSizeProfile) As DRAVOLIOLayoutInset
        Dim resolvedProfile = DRAVOLIOSizeProfile.Normalize(profile)
        Dim topPadding = _outerPadding.Top * resolvedProfile.GapScale
        ' With a chrome shell, the reserved inset already moves the top down, so the top padding
        ' is dropped to avoid doubling it. Left, right and bottom stay scaled by GapScale.
        If _standardChromeShell IsNot Nothing Then
            topPadding = 0.0F
        End If

        Return New DRAVOLIOLayoutInset(_outerPadding.Left * resolvedProfile.GapScale,
                                  topPadding,
                                  _outerPadding.Right * resolvedProfile.GapScale,
                                  _outerPadding.Bottom * resolvedProfile.GapScale)
    End Function

    ''' <summary>
    ''' The side-size preset picks a base width token, which is multiplied by WidthScale. Undefined
    ''' values use the Default width.
    ''' </summary>
    Private Shared Function ResolveSidebarWidth(size As DRAVOLIOApplicationSurfaceSideSize, profile As DRAVOLIOSizeProfile) As Single
        Dim baseWidth As Single
        Select Case NormalizeSidebarSize(size)
            Case DRAVOLIOApplicationSurfaceSideSize.Compact
                baseWidth = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceSideCompactWidth
            Case DRAVOLIOApplicationSurfaceSideSize.Wide
                baseWidth = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceSideWideWidth
            Case Else
                baseWidth = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceSideDefaultWidth
        End Select

        Return baseWidth * DRAVOLIOSizeProfile.Normalize(profile).WidthScale
    End Function

    ''' <summary>
    ''' The bar-height preset is used for the command bar and the sidebar footer, scaled by
    ''' HeightScale.
    ''' </summary>
    Private Shared Function ResolveBarHeight(size As DRAVOLIOApplicationSurfaceBarSize, profile As DRAVOLIOSizeProfile) As Single
        Dim baseHeight As Single
        Select Case NormalizeBarSize(size)
            Case DRAVOLIOApplicationSurfaceBarSize.Compact
                baseHeight = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceBarCompactHeight
            Case DRAVOLIOApplicationSurfaceBarSize.Large
                baseHeight = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceBarLargeHeight
            Case Else
                baseHeight = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceBarDefaultHeight
        End Select

        Return baseHeight * DRAVOLIOSizeProfile.Normalize(profile).HeightScale
    End Function

    ''' <summary>
    ''' Same preset scheme as ResolveBarHeight, but with separate footer tokens, so a footer and a
    ''' command bar of equal size can differ in height.
    ''' </summary>
    Private Shared Function ResolveFooterHeight(size As DRAVOLIOApplicationSurfaceBarSize, profile As DRAVOLIOSizeProfile) As Single
        Dim baseHeight As Single
        Select Case NormalizeBarSize(size)
            Case DRAVOLIOApplicationSurfaceBarSize.Compact
                baseHeight = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceFooterCompactHeight
            Case DRAVOLIOApplicationSurfaceBarSize.Large
                baseHeight = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceFooterLargeHeight
            Case Else
                baseHeight = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceFooterDefaultHeight
        End Select

        Return baseHeight * DRAVOLIOSizeProfile.Normalize(profile).HeightScale
    End Function

    ''' <summary>
    ''' With the command background visible, the result is the larger of the bar height and the
    ''' command background height, both scaled by HeightScale. Turning the background on can
    ''' therefore only grow the bar.
    ''' </summary>
    Private Function ResolveCommandBarHeight(size As DRAVOLIOApplicationSurfaceBarSize, profile As DRAVOLIOSizeProfile) As Single
        Dim barHeight = ResolveBarHeight(size, profile)
        If Not IsCommandBackgroundVisible() Then
            Return barHeight
        End If

        Dim baseHeight As Single
        Select Case NormalizeBarSize(size)
            Case DRAVOLIOApplicationSurfaceBarSize.Compact
                baseHeight = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceCommandBackgroundCompactHeight
            Case DRAVOLIOApplicationSurfaceBarSize.Large
                baseHeight = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceCommandBackgroundLargeHeight
            Case Else
                baseHeight = DRAVOLIOApplicationLayoutSizeTokens.ApplicationSurfaceCommandBackgroundDefaultHeight
        End Select

        Dim minimumHeight = baseHeight * DRAVOLIOSizeProfile.Normalize(profile).HeightScale
        Return Math.Max(barHeight, minimumHeight)
    End Function

    Private Function ShouldPlaceCommandBarInMainArea() As Boolean
        If _commandBarPage Is Nothing Then
            Return False
        End If

        Select Case NormalizeCommandBarPlacement(_commandBarPlacement)
            Case DRAVOLIOApplicationSurfaceCommandBarPlacement.FullApplicationSurfaceTop
                Return False
            Case DRAVOLIOApplicationSurfaceCommandBarPlacement.MainAreaTop
                Return True
            Case Else
                ' For Auto, the command bar moves into the main area, beside the sidebar, only
                ' when a side column exists.
                Return _sidebarPage IsNot Nothing OrElse _sidebarFooterPage IsNot Nothing
        End Select
    End Function

    Private Function ShouldPlaceFooterInMainArea() As Boolean
        If _footerPage Is Nothing Then
            Return False
        End If

        ' Only MainAreaBottom places the footer in the main area. Undefined values normalize to
        ' FullApplicationSurfaceBottom, and with no footer page the result is always False.
        Return NormalizeFooterPlacement(_footerPlacement) = DRAVOLIOApplicationSurfaceFooterPlacement.MainAreaBottom
    End Function

    Private Shared Function MoveTop(bounds As SKRect, delta As Single) As SKRect
        ' Negative deltas count as 0, and the top never passes the bottom. Example: top 0, bottom
        ' 100 and delta 120 give top 100, a zero-height rectangle.
        Dim newTop = Math.Min(bounds.Bottom, bounds.Top + Math.Max(0.0F, delta))
        Return New SKRect(bounds.Left, newTop, bounds.Right, bounds.Bottom)
    End Function

    Private Shared Function MoveBottom(bounds As SKRect, delta As Single) As SKRect
        ' Mirrors MoveTop: the bottom moves up by a non-negative delta and never passes the top.
        Dim newBottom = Math.Max(bounds.Top, bounds.Bottom - Math.Max(0.0F, delta))
        Return New SKRect(bounds.Left, bounds.Top, bounds.Right, newBottom)
    End Function

    Private Shared Function NormalizeRhythm(value As DRAVOLIOApplicationSurfaceRhythm) As DRAVOLIOApplicationSurfaceRhythm
        ' IsDefined rejects integers cast to the enum that match no declared member. Those fall
        ' back to the default, so Select Case never sees an unknown value.
        If [Enum].IsDefined(GetType(DRAVOLIOApplicationSurfaceRhythm), value) Then
            Return value
        End If

        Return DRAVOLIOApplicationSurfaceRhythm.Comfortable
    End Function

    Private Shared Function NormalizeCommandBarPlacement(value As DRAVOLIOApplicationSurfaceCommandBarPlacement) As DRAVOLIOApplicationSurfaceCommandBarPlacement
        If [Enum].IsDefined(GetType(DRAVOLIOApplicationSurfaceCommandBarPlacement), value) Then
            Return value
        End If

        Return DRAVOLIOApplicationSurfaceCommandBarPlacement.Auto
    End Function

    Private Shared Function NormalizeFooterPlacement(value As DRAVOLIOApplicationSurfaceFooterPlacement) As DRAVOLIOApplicationSurfaceFooterPlacement
        If [Enum].IsDefined(GetType(DRAVOLIOApplicationSurfaceFooterPlacement), value) Then
            Return value
        End If

        Return DRAVOLIOApplicationSurfaceFooterPlacement.FullApplicationSurfaceBottom
    End Function

    Private Shared Function NormalizeSidebarSize(size As DRAVOLIOApplicationSurfaceSideSize) As DRAVOLIOApplicationSurfaceSideSize
        If [Enum].IsDefined(GetType(DRAVOLIOApplicationSurfaceSideSize), size) Then
            Return size
        End If

        Return DRAVOLIOApplicationSurfaceSideSize.Default
    End Function

    Private Shared Function NormalizeBarSize(size As DRAVOLIOApplicationSurfaceBarSize) As DRAVOLIOApplicationSurfaceBarSize
        If [Enum].IsDefined(GetType(DRAVOLIOApplicationSurfaceBarSize), size) Then
            Return size
        End If

        Return DRAVOLIOApplicationSurfaceBarSize.Default
    End Function

    Friend Shared Function SafeNonNegative(value As Single) As Single
        ' NaN, both infinities and negatives become 0; zero and positive finite values pass
        ' through unchanged.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
            Return 0.0F
        End If

        Return value
    End Function

End Class
End Namespace
