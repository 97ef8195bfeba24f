' Fluent builders that gather controls and nested layout groups and turn them into layout nodes
' when the page is built. The page builder keeps every kind of entry in one ordered list: single
' controls, sections, grid, flow and stack builders, the specialised group builders, and nested
' pages. BuildNode and CollectControls both walk that list in insertion order and dispatch on each
' entry's runtime type. Every setter returns the builder so calls can be chained. Group factories
' add the child builder to the page at once and return it, so changes made to it later still show
' up at build time. Lengths are stored unscaled and are scaled by the size profile only during
' BuildNode.
Imports System.ComponentModel
Imports ZenleNor.Controls
Imports ZenleNor.Layout

Namespace ZenleNor.Application
Public NotInheritable Class DRAVOLIOApplicationLayoutPageBuilder
    ''' <summary>
    ''' Typed as Object because it holds unrelated entry types; list order is the order of the
    ''' children in the built page node. An entry whose type BuildEntryNode does not recognise adds
    ''' no node.
    ''' </summary>
    Private ReadOnly _entries As New List(Of Object)()
    ''' <summary>
    ''' These three defaults come from the size tokens and are stored at base size; BuildNode scales
    ''' them with the effective size profile.
    ''' </summary>
    Private _spacing As Single = DRAVOLIOApplicationLayoutSizeTokens.PageSpacing
    Private _padding As DRAVOLIOLayoutInset = DRAVOLIOApplicationLayoutSizeTokens.PagePadding()
    Private _maxContentWidth As Single = DRAVOLIOApplicationLayoutSizeTokens.PageMaxContentWidth
    ''' <summary>
    ''' When set, BuildNode uses this profile's spacing, padding and max width exactly as they are
    ''' and ignores the three fields above and the size profile passed in. Every Spacing, Padding
    ''' and MaxContentWidth overload clears it.
    ''' </summary>
    Private _resolvedApplicationPageProfile As DRAVOLIOApplicationPageLayoutProfile
    ''' <summary>
    ''' Nothing in this class reads these two fields during BuildNode; they are exposed only through
    ''' the two Internal properties below.
    ''' </summary>
    Private _verticalScrollEnabled As Boolean = False
    Private _verticalScrollKey As String = String.Empty

    ''' <summary>
    ''' Only the most recent setter call matters. Calling this after manual setters hides their
    ''' values at build time, but it does not erase them. For example, Padding(x).ApplicationPage(k,
    ''' s).Spacing(y) clears the profile again, so the page is built with padding x, spacing y and
    ''' the default max width.
    ''' </summary>
    Public Function ApplicationPage(kind As DRAVOLIOApplicationPageLayoutKind, shell As DRAVOLIOApplicationWindowShell) As DRAVOLIOApplicationLayoutPageBuilder
        _resolvedApplicationPageProfile = DRAVOLIOApplicationLayoutPolicy.ResolvePage(kind, shell)
        Return Me
    End Function

    Private Sub ClearResolvedApplicationPageProfile()
        _resolvedApplicationPageProfile = Nothing
    End Sub

    ''' <summary>
    ''' Raw values go through SafeNonNegative, so NaN, infinities and negatives become 0; for
    ''' example, -4 is stored as 0.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Spacing(value As Single) As DRAVOLIOApplicationLayoutPageBuilder
        ClearResolvedApplicationPageProfile()
        _spacing = SafeNonNegative(value)
        Return Me
    End Function

    ''' <summary>
    ''' The spacing token is resolved to its base length at this point; scaling for the size profile
    ''' happens later, in BuildNode.
    ''' </summary>
    Public Function Spacing(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutPageBuilder
        ClearResolvedApplicationPageProfile()
        _spacing = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
        Return Me
    End Function

    ''' <summary>
    ''' Uses the single value for all four sides of the inset.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Padding(all As Single) As DRAVOLIOApplicationLayoutPageBuilder
        ClearResolvedApplicationPageProfile()
        _padding = New DRAVOLIOLayoutInset(all)
        Return Me
    End Function

    ''' <summary>
    ''' The token is resolved to a base inset now, and BuildNode scales it later.
    ''' </summary>
    Public Function Padding(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutPageBuilder
        ClearResolvedApplicationPageProfile()
        _padding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(value)
        Return Me
    End Function

    ''' <summary>
    ''' The inset is stored exactly as given.
    ''' </summary>
    Friend Function Padding(value As DRAVOLIOLayoutInset) As DRAVOLIOApplicationLayoutPageBuilder
        ClearResolvedApplicationPageProfile()
        _padding = value
        Return Me
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Padding(left As Single, top As Single, right As Single, bottom As Single) As DRAVOLIOApplicationLayoutPageBuilder
        ClearResolvedApplicationPageProfile()
        _padding = New DRAVOLIOLayoutInset(left, top, right, bottom)
        Return Me
    End Function

    ''' <summary>
    ''' Clamped like Spacing, so an invalid width becomes 0. That is the same value the profile
    ''' branch of BuildNode passes when the profile has no max content width.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function MaxContentWidth(value As Single) As DRAVOLIOApplicationLayoutPageBuilder
        ClearResolvedApplicationPageProfile()
        _maxContentWidth = SafeNonNegative(value)
        Return Me
    End Function

    ''' <summary>
    ''' The key is trimmed, and a key that is Nothing or only whitespace falls back to the workspace
    ''' key. For example, "  " becomes the default key. Calling this again replaces the earlier key.
    ''' </summary>
    Friend Function EnableVerticalScrollInternal(scrollKey As String) As DRAVOLIOApplicationLayoutPageBuilder
        _verticalScrollEnabled = True
        _verticalScrollKey = If(scrollKey, String.Empty).Trim()
        If _verticalScrollKey.Length = 0 Then
            _verticalScrollKey = "DRAVOLIOApplicationWindow.Pages.Workspace"
        End If
        Return Me
    End Function

    Friend ReadOnly Property IsVerticalScrollEnabledInternal As Boolean
        Get
            Return _verticalScrollEnabled
        End Get
    End Property

    ''' <summary>
    ''' The fallback also covers pages where scrolling was never enabled, because the field starts
    ''' empty. As a result, callers never get an empty key.
    ''' </summary>
    Friend ReadOnly Property VerticalScrollKeyInternal As String
        Get
            Return If(_verticalScrollKey.Length = 0, "DRAVOLIOApplicationWindow.Pages.Workspace", _verticalScrollKey)
        End Get
    End Property

    ''' <summary>
    ''' Nothing controls are skipped. If none are left, no section entry is added, so a call with no
    ''' usable controls leaves the page unchanged. Each control gets no size intent and Stretch
    ''' alignment, and the section uses the section-spacing token with no inset.
    ''' </summary>
    Public Function Section(ParamArray controls() As DRAVOLIOControlBase) As DRAVOLIOApplicationLayoutPageBuilder
        Dim entriesForSection As New List(Of DRAVOLIOApplicationLayoutControlEntry)()
        If controls IsNot Nothing Then
            For Each control As DRAVOLIOControlBase In controls
                If control IsNot Nothing Then
                    entriesForSection.Add(New DRAVOLIOApplicationLayoutControlEntry(control, Nothing, DRAVOLIOLayoutCrossAlignment.Stretch))
                End If
            Next
        End If

        If entriesForSection.Count > 0 Then
            _entries.Add(New DRAVOLIOApplicationLayoutSectionEntry(entriesForSection, DRAVOLIOApplicationLayoutSizeTokens.PageSectionSpacing, DRAVOLIOLayoutInset.Empty))
        End If
        Return Me
    End Function

    ''' <summary>
    ''' When no size intent is given, the control gets FillWidth; an explicit intent is used as
    ''' given. In both cases the control is stretched across the page.
    ''' </summary>
    Public Function FullWidth(control As DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationLayoutPageBuilder
        If control IsNot Nothing Then
            _entries.Add(New DRAVOLIOApplicationLayoutControlEntry(control, If(sizeIntent, DRAVOLIOSize.FillWidth), DRAVOLIOLayoutCrossAlignment.Stretch))
        End If
        Return Me
    End Function

    ''' <summary>
    ''' Differs from FullWidth only in passing a Nothing size intent, so the FillWidth default is
    ''' not applied; the control is still stretched.
    ''' </summary>
    Friend Function FullWidthUsingControlSize(control As DRAVOLIOControlBase) As DRAVOLIOApplicationLayoutPageBuilder
        If control IsNot Nothing Then
            _entries.Add(New DRAVOLIOApplicationLayoutControlEntry(control, Nothing, DRAVOLIOLayoutCrossAlignment.Stretch))
        End If
        Return Me
    End Function

    ''' <summary>
    ''' Unlike FullWidth, this uses Start cross alignment, and the size intent is passed through
    ''' unchanged, including Nothing.
    ''' </summary>
    Public Function Add(control As DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationLayoutPageBuilder
        If control IsNot Nothing Then
            _entries.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, DRAVOLIOLayoutCrossAlignment.Start))
        End If
        Return Me
    End Function

    ''' <summary>
    ''' Returns the grid builder, not the page, so further chained calls configure the grid. The
    ''' grid is added to the page before any children are added to it, so an empty grid still
    ''' produces a node.
    ''' </summary>
    Public Function Grid(columns As Integer) As DRAVOLIOApplicationLayoutGridBuilder
        Dim grid_ As New DRAVOLIOApplicationLayoutGridBuilder(columns)
        _entries.Add(grid_)
        Return grid_
    End Function

    ''' <summary>
    ''' Same pattern as Grid: the flow builder is added now and returned for further configuration.
    ''' </summary>
    Public Function Flow() As DRAVOLIOApplicationLayoutFlowBuilder
        Dim flow_ As New DRAVOLIOApplicationLayoutFlowBuilder()
        _entries.Add(flow_)
        Return flow_
    End Function

    ''' <summary>
    ''' Both stack factories add the stack at once; its orientation is fixed when it is constructed.
    ''' </summary>
    Public Function StackVertical() As DRAVOLIOApplicationLayoutStackBuilder
        Dim stack_ As New DRAVOLIOApplicationLayoutStackBuilder(DRAVOLIOLayoutOrientation.Vertical)
        _entries.Add(stack_)
        Return stack_
    End Function

    Public Function StackHorizontal() As DRAVOLIOApplicationLayoutStackBuilder
        Dim stack_ As New DRAVOLIOApplicationLayoutStackBuilder(DRAVOLIOLayoutOrientation.Horizontal)
        _entries.Add(stack_)
        Return stack_
    End Function

    ''' <summary>
    ''' Returns the group builder for chaining; use the callback overload to stay in the page's
    ''' chain.
    ''' </summary>
    Public Function ActionGroup() As DRAVOLIOApplicationActionGroupLayoutBuilder
        Dim group As New DRAVOLIOApplicationActionGroupLayoutBuilder()
        _entries.Add(group)
        Return group
    End Function

    ''' <summary>
    ''' The Nothing check runs before anything is added, so a rejected call leaves the page
    ''' unchanged. The group is added before the callback runs, so if the callback throws, the
    ''' partly configured group stays on the page.
    ''' </summary>
    Public Function ActionGroup(buildAction As Action(Of DRAVOLIOApplicationActionGroupLayoutBuilder)) As DRAVOLIOApplicationLayoutPageBuilder
        If buildAction Is Nothing Then
            Throw New ArgumentNullException(NameOf(buildAction))
        End If

        Dim group As DRAVOLIOApplicationActionGroupLayoutBuilder = ActionGroup()
        buildAction(group)
        Return Me
    End Function

    Public Function FilterBar() As DRAVOLIOApplicationFilterBarLayoutBuilder
        Dim filterBarBuilder As New DRAVOLIOApplicationFilterBarLayoutBuilder()
        _entries.Add(filterBarBuilder)
        Return filterBarBuilder
    End Function

    ''' <summary>
    ''' Follows the same order as the ActionGroup callback overload: check the argument, add the
    ''' builder, then run the callback.
    ''' </summary>
    Public Function FilterBar(buildAction As Action(Of DRAVOLIOApplicationFilterBarLayoutBuilder)) As DRAVOLIOApplicationLayoutPageBuilder
        If buildAction Is Nothing Then
            Throw New ArgumentNullException(NameOf(buildAction))
        End If

        Dim filterBarBuilder As DRAVOLIOApplicationFilterBarLayoutBuilder = FilterBar()
        buildAction(filterBarBuilder)
        Return Me
    End Function

    Public Function FormRow() As DRAVOLIOApplicationFormRowLayoutBuilder
        Dim formRowBuilder As New DRAVOLIOApplicationFormRowLayoutBuilder()
        _entries.Add(formRowBuilder)
        Return formRowBuilder
    End Function

    ''' <summary>
    ''' Same check-add-callback order as the other callback overloads.
    ''' </summary>
    Public Function FormRow(buildAction As Action(Of DRAVOLIOApplicationFormRowLayoutBuilder)) As DRAVOLIOApplicationLayoutPageBuilder
        If buildAction Is Nothing Then
            Throw New ArgumentNullException(NameOf(buildAction))
        End If

        Dim formRowBuilder As DRAVOLIOApplicationFormRowLayoutBuilder = FormRow()
        buildAction(formRowBuilder)
        Return Me
    End Function

    Public Function Gallery() As DRAVOLIOApplicationGalleryLayoutBuilder
        Dim galleryBuilder As New DRAVOLIOApplicationGalleryLayoutBuilder()
        _entries.Add(galleryBuilder)
        Return galleryBuilder
    End Function

    ''' <summary>
    ''' Same check-add-callback order as the other callback overloads.
    ''' </summary>
    Public Function Gallery(buildAction As Action(Of DRAVOLIOApplicationGalleryLayoutBuilder)) As DRAVOLIOApplicationLayoutPageBuilder
        If buildAction Is Nothing Then
            Throw New ArgumentNullException(NameOf(buildAction))
        End If

        Dim galleryBuilder As DRAVOLIOApplicationGalleryLayoutBuilder = Gallery()
        buildAction(galleryBuilder)
        Return Me
    End Function

    Public Function SplitPane() As DRAVOLIOApplicationSplitPaneLayoutBuilder
        Dim splitPaneBuilder As New DRAVOLIOApplicationSplitPaneLayoutBuilder()
        _entries.Add(splitPaneBuilder)
        Return splitPaneBuilder
    End Function

    ''' <summary>
    ''' Same check-add-callback order as the other callback overloads.
    ''' </summary>
    Public Function SplitPane(buildAction As Action(Of DRAVOLIOApplicationSplitPaneLayoutBuilder)) As DRAVOLIOApplicationLayoutPageBuilder
        If buildAction Is Nothing Then
            Throw New ArgumentNullException(NameOf(buildAction))
        End If

        Dim splitPaneBuilder As DRAVOLIOApplicationSplitPaneLayoutBuilder = SplitPane()
        buildAction(splitPaneBuilder)
        Return Me
    End Function

    ''' <summary>
    ''' The nested page is kept by reference, so later changes to it are reflected when the parent
    ''' is built. Adding the page to itself is rejected, which prevents BuildEntryNode from calling
    ''' back into the same page. The nested page builds its own Page node, using its own spacing and
    ''' padding.
    ''' </summary>
    Friend Function IncludePage(page As DRAVOLIOApplicationLayoutPageBuilder) As DRAVOLIOApplicationLayoutPageBuilder
        If page IsNot Nothing AndAlso Not Object.ReferenceEquals(page, Me) Then
            _entries.Add(page)
        End If
        Return Me
    End Function

    ''' <summary>
    ''' Each entry is built with the same normalized profile. An entry that yields Nothing is
    ''' dropped, so unrecognised entries leave no gap in the list of children.
    ''' </summary>
    Friend Function BuildNode(Optional sizeProfile As DRAVOLIOSizeProfile = Nothing) As DRAVOLIOLayoutNode
        Dim effectiveSizeProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
        Dim children As New List(Of DRAVOLIOLayoutNode)()
        For Each entry As Object In _entries
            Dim childNode As DRAVOLIOLayoutNode = BuildEntryNode(entry, effectiveSizeProfile)
            If childNode IsNot Nothing Then
                children.Add(childNode)
            End If
        Next

        ' On the profile path the values are not scaled by the size profile; a profile without a
        ' max content width passes 0.
        If _resolvedApplicationPageProfile IsNot Nothing Then
            Return DRAVOLIOLayoutBuilder.Page(children, _resolvedApplicationPageProfile.Spacing, _resolvedApplicationPageProfile.Padding, If(_resolvedApplicationPageProfile.HasMaxContentWidth, _resolvedApplicationPageProfile.MaxContentWidth, 0.0F))
        End If

        ' On the manual path, spacing, padding and max width are each scaled by the effective size
        ' profile.
        Return DRAVOLIOLayoutBuilder.Page(
            children,
            DRAVOLIOLayoutSpacingResolver.ScaleLength(_spacing, effectiveSizeProfile),
            DRAVOLIOLayoutSpacingResolver.ScaleInset(_padding, effectiveSizeProfile),
            DRAVOLIOLayoutSpacingResolver.ScaleWidth(_maxContentWidth, effectiveSizeProfile))
    End Function

    ''' <summary>
    ''' Appends to the list the caller supplies and never clears it. Controls come out in entry
    ''' order, including those inside nested groups and pages. A Nothing target is ignored.
    ''' </summary>
    Friend Sub CollectControls(target As IList(Of DRAVOLIOControlBase))
        If target Is Nothing Then Exit Sub
        For Each entry As Object In _entries
            CollectEntryControls(entry, target)
        Next
    End Sub

    ''' <summary>
    ''' Control entries are built without the size profile, while every group and nested page
    ''' receives it. A new entry type needs a branch both here and in CollectEntryControls, or it is
    ''' silently left out.
    ''' </summary>
    Private Shared Function BuildEntryNode(entry As Object, profile As DRAVOLIOSizeProfile) As DRAVOLIOLayoutNode
        If TypeOf entry Is DRAVOLIOApplicationLayoutControlEntry Then
            Return DirectCast(entry, DRAVOLIOApplicationLayoutControlEntry).BuildNode()
        End If

        If TypeOf entry Is DRAVOLIOApplicationLayoutSectionEntry Then
            Return DirectCast(entry, DRAVOLIOApplicationLayoutSectionEntry).BuildNode(profile)
        End If

        If TypeOf entry Is DRAVOLIOApplicationLayoutGridBuilder Then
            Return DirectCast(entry, DRAVOLIOApplicationLayoutGridBuilder).BuildNode(profile)
        End If

        If TypeOf entry Is DRAVOLIOApplicationLayoutFlowBuilder Then
            Return DirectCast(entry, DRAVOLIOApplicationLayoutFlowBuilder).BuildNode(profile)
        End If

        If TypeOf entry Is DRAVOLIOApplicationLayoutStackBuilder Then
            Return DirectCast(entry, DRAVOLIOApplicationLayoutStackBuilder).BuildNode(profile)
        End If

        If TypeOf entry Is DRAVOLIOApplicationSplitPaneLayoutBuilder Then
            Return DirectCast(entry, DRAVOLIOApplicationSplitPaneLayoutBuilder).BuildNode(profile)
        End If

        If TypeOf entry Is DRAVOLIOApplicationActionGroupLayoutBuilder Then
            Return DirectCast(entry, DRAVOLIOApplicationActionGroupLayoutBuilder).BuildNode(profile)
        End If

        If TypeOf entry Is DRAVOLIOApplicationFilterBarLayoutBuilder Then
            Return DirectCast(entry, DRAVOLIOApplicationFilterBarLayoutBuilder).BuildNode(profile)
        End If

        If TypeOf entry Is DRAVOLIOApplicationFormRowLayoutBuilder Then
            Return DirectCast(entry, DRAVOLIOApplicationFormRowLayoutBuilder).BuildNode(profile)
        End If

        If TypeOf entry Is DRAVOLIOApplicationGalleryLayoutBuilder Then
            Return DirectCast(entry, DRAVOLIOApplicationGalleryLayoutBuilder).BuildNode(profile)
        End If

        ' A nested page recurses into its own BuildNode, passing on the parent's normalized
        ' profile.
        If TypeOf entry Is DRAVOLIOApplicationLayoutPageBuilder Then
            Return DirectCast(entry, DRAVOLIOApplicationLayoutPageBuilder).BuildNode(profile)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same type checks as BuildEntryNode; each match returns early, and an unrecognised
    ''' entry contributes no controls.
    ''' </summary>
    Private Shared Sub CollectEntryControls(entry As Object, target As IList(Of DRAVOLIOControlBase))
        If TypeOf entry Is DRAVOLIOApplicationLayoutControlEntry Then
            DirectCast(entry, DRAVOLIOApplicationLayoutControlEntry).CollectControls(target)
            Exit Sub
        End If

        If TypeOf entry Is DRAVOLIOApplicationLayoutSectionEntry Then
            DirectCast(entry, DRAVOLIOApplicationLayoutSectionEntry).CollectControls(target)
            Exit Sub
        End If

        If TypeOf entry Is DRAVOLIOApplicationLayoutGridBuilder Then
            DirectCast(entry, DRAVOLIOApplicationLayoutGridBuilder).CollectControls(target)
            Exit Sub
        End If

        If TypeOf entry Is DRAVOLIOApplicationLayoutFlowBuilder Then
            DirectCast(entry, DRAVOLIOApplicationLayoutFlowBuilder).CollectControls(target)
            Exit Sub
        End If

        If TypeOf entry Is DRAVOLIOApplicationLayoutStackBuilder Then
            DirectCast(entry, DRAVOLIOApplicationLayoutStackBuilder).CollectControls(target)
            Exit Sub
        End If

        If TypeOf entry Is DRAVOLIOApplicationSplitPaneLayoutBuilder Then
            DirectCast(entry, DRAVOLIOApplicationSplitPaneLayoutBuilder).CollectControls(target)
            Exit Sub
        End If

        If TypeOf entry Is DRAVOLIOApplicationActionGroupLayoutBuilder Then
            DirectCast(entry, DRAVOLIOApplicationActionGroupLayoutBuilder).CollectControls(target)
            Exit Sub
        End If

        If TypeOf entry Is DRAVOLIOApplicationFilterBarLayoutBuilder Then
            DirectCast(entry, DRAVOLIOApplicationFilterBarLayoutBuilder).CollectControls(target)
            Exit Sub
        End If

        If TypeOf entry Is DRAVOLIOApplicationFormRowLayoutBuilder Then
            DirectCast(entry, DRAVOLIOApplicationFormRowLayoutBuilder).CollectControls(target)
            Exit Sub
        End If

        If TypeOf entry Is DRAVOLIOApplicationGalleryLayoutBuilder Then
            DirectCast(entry, DRAVOLIOApplicationGalleryLayoutBuilder).CollectControls(target)
            Exit Sub
        End If

        If TypeOf entry Is DRAVOLIOApplicationLayoutPageBuilder Then
            DirectCast(entry, DRAVOLIOApplicationLayoutPageBuilder).CollectControls(target)
        End If
    End Sub

    ''' <summary>
    ''' Shared by all the builders in this file. For example, NaN gives 0, positive infinity gives
    ''' 0, -3 gives 0, and 12.5 stays 12.5.
    ''' </summary>
    Friend Shared Function SafeNonNegative(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
            Return 0.0F
        End If
        Return value
    End Function
End Class

''' <summary>
''' Holds only direct control entries and lays them out with a fixed number of columns. Gap and
''' padding are stored at base size and scaled in BuildNode.
''' </summary>
Public NotInheritable Class DRAVOLIOApplicationLayoutGridBuilder
    Private ReadOnly _children As New List(Of DRAVOLIOApplicationLayoutControlEntry)()
    Private ReadOnly _columns As Integer
    Private _gap As Single = DRAVOLIOApplicationLayoutSizeTokens.GridGap
    Private _padding As DRAVOLIOLayoutInset = DRAVOLIOLayoutInset.Empty
    Private _groupSizingMode As DRAVOLIOLayoutGroupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic

    ''' <summary>
    ''' The column count is clamped to at least 1; for example, 0 or -2 both become 1.
    ''' </summary>
    Friend Sub New(columns As Integer)
        _columns = Math.Max(1, columns)
    End Sub

    ''' <summary>
    ''' The raw gap is clamped with SafeNonNegative, like the page's spacing.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Gap(value As Single) As DRAVOLIOApplicationLayoutGridBuilder
        _gap = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(value)
        Return Me
    End Function

    Public Function Gap(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutGridBuilder
        _gap = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
        Return Me
    End Function

    ''' <summary>
    ''' Both Spacing overloads forward to Gap, so spacing and gap share one setting.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Spacing(value As Single) As DRAVOLIOApplicationLayoutGridBuilder
        Return Gap(value)
    End Function

    Public Function Spacing(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutGridBuilder
        Return Gap(value)
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Padding(all As Single) As DRAVOLIOApplicationLayoutGridBuilder
        _padding = New DRAVOLIOLayoutInset(all)
        Return Me
    End Function

    Public Function Padding(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutGridBuilder
        _padding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(value)
        Return Me
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Padding(left As Single, top As Single, right As Single, bottom As Single) As DRAVOLIOApplicationLayoutGridBuilder
        _padding = New DRAVOLIOLayoutInset(left, top, right, bottom)
        Return Me
    End Function

    ''' <summary>
    ''' The three sizing-mode methods overwrite one field, so the last one called wins; the default
    ''' is Intrinsic.
    ''' </summary>
    Public Function EqualItemWidth() As DRAVOLIOApplicationLayoutGridBuilder
        _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualWidth
        Return Me
    End Function

    Public Function EqualItemSize() As DRAVOLIOApplicationLayoutGridBuilder
        _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualSize
        Return Me
    End Function

    Public Function IntrinsicItemSize() As DRAVOLIOApplicationLayoutGridBuilder
        _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic
        Return Me
    End Function

    ''' <summary>
    ''' Grid cells are stretched; a Nothing control is ignored.
    ''' </summary>
    Public Function Add(control As DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationLayoutGridBuilder
        If control IsNot Nothing Then
            _children.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, DRAVOLIOLayoutCrossAlignment.Stretch))
        End If
        Return Me
    End Function

    ''' <summary>
    ''' Unlike the page, every child yields a node here and none are filtered out. The grid's cross
    ''' alignment is always Stretch.
    ''' </summary>
    Friend Function BuildNode(Optional sizeProfile As DRAVOLIOSizeProfile = Nothing) As DRAVOLIOLayoutNode
        Dim effectiveSizeProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
        Dim nodes As New List(Of DRAVOLIOLayoutNode)()
        For Each child As DRAVOLIOApplicationLayoutControlEntry In _children
            nodes.Add(child.BuildNode())
        Next
        Return DRAVOLIOLayoutBuilder.Grid(nodes, _columns,
            DRAVOLIOLayoutSpacingResolver.ScaleLength(_gap, effectiveSizeProfile),
            DRAVOLIOLayoutSpacingResolver.ScaleInset(_padding, effectiveSizeProfile),
            DRAVOLIOLayoutCrossAlignment.Stretch,
            _groupSizingMode)
    End Function

    Friend Sub CollectControls(target As IList(Of DRAVOLIOControlBase))
        If target Is Nothing Then Exit Sub
        For Each child As DRAVOLIOApplicationLayoutControlEntry In _children
            child.CollectControls(target)
        Next
    End Sub
End Class

''' <summary>
''' Works like the grid builder, but without a column count, with the flow-gap token as default, and
''' with Start cross alignment for both children and the flow.
''' </summary>
Public NotInheritable Class DRAVOLIOApplicationLayoutFlowBuilder
    Private ReadOnly _children As New List(Of DRAVOLIOApplicationLayoutControlEntry)()
    Private _gap As Single = DRAVOLIOApplicationLayoutSizeTokens.FlowGap
    Private _padding As DRAVOLIOLayoutInset = DRAVOLIOLayoutInset.Empty
    Private _groupSizingMode As DRAVOLIOLayoutGroupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Gap(value As Single) As DRAVOLIOApplicationLayoutFlowBuilder
        _gap = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(value)
        Return Me
    End Function

    Public Function Gap(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutFlowBuilder
        _gap = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
        Return Me
    End Function

    ''' <summary>
    ''' Only the token overload exists here; it forwards to Gap.
    ''' </summary>
    Public Function Spacing(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutFlowBuilder
        Return Gap(value)
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Padding(all As Single) As DRAVOLIOApplicationLayoutFlowBuilder
        _padding = New DRAVOLIOLayoutInset(all)
        Return Me
    End Function

    Public Function Padding(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutFlowBuilder
        _padding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(value)
        Return Me
    End Function

    Public Function EqualItemWidth() As DRAVOLIOApplicationLayoutFlowBuilder
        _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualWidth
        Return Me
    End Function

    Public Function EqualItemSize() As DRAVOLIOApplicationLayoutFlowBuilder
        _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualSize
        Return Me
    End Function

    Public Function IntrinsicItemSize() As DRAVOLIOApplicationLayoutFlowBuilder
        _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic
        Return Me
    End Function

    ''' <summary>
    ''' Flow items use Start alignment, so they are not stretched; a Nothing control is ignored.
    ''' </summary>
    Public Function Add(control As DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationLayoutFlowBuilder
        If control IsNot Nothing Then
            _children.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, DRAVOLIOLayoutCrossAlignment.Start))
        End If
        Return Me
    End Function

    ''' <summary>
    ''' The gap and padding are scaled by the normalized profile, and the flow itself uses Start
    ''' cross alignment.
    ''' </summary>
    Friend Function BuildNode(Optional sizeProfile As DRAVOLIOSizeProfile = Nothing) As DRAVOLIOLayoutNode
        Dim effectiveSizeProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
        Dim nodes As New List(Of DRAVOLIOLayoutNode)()
        For Each child As DRAVOLIOApplicationLayoutControlEntry In _children
            nodes.Add(child.BuildNode())
        Next
        Return DRAVOLIOLayoutBuilder.Flow(nodes,
            DRAVOLIOLayoutSpacingResolver.ScaleLength(_gap, effectiveSizeProfile),
            DRAVOLIOLayoutSpacingResolver.ScaleInset(_padding, effectiveSizeProfile),
            DRAVOLIOLayoutCrossAlignment.Start,
            _groupSizingMode)
    End Function

    Friend Sub CollectControls(target As IList(Of DRAVOLIOControlBase))
        If target Is Nothing Then Exit Sub
        For Each child As DRAVOLIOApplicationLayoutControlEntry In _children
            child.CollectControls(target)
        Next
    End Sub
End Class

''' <summary>
''' A stack's orientation is fixed when it is constructed. Its cross alignment can be changed with
''' Stretch or HugContent, and the default is Stretch.
''' </summary>
Public NotInheritable Class DRAVOLIOApplicationLayoutStackBuilder
    Private ReadOnly _children As New List(Of DRAVOLIOApplicationLayoutControlEntry)()
    Private ReadOnly _orientation As DRAVOLIOLayoutOrientation
    Private _spacing As Single = DRAVOLIOApplicationLayoutSizeTokens.StackSpacing
    Private _padding As DRAVOLIOLayoutInset = DRAVOLIOLayoutInset.Empty
    Private _alignment As DRAVOLIOLayoutCrossAlignment = DRAVOLIOLayoutCrossAlignment.Stretch
    Private _groupSizingMode As DRAVOLIOLayoutGroupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic

    ''' <summary>
    ''' Only the page builder creates stacks, through StackVertical and StackHorizontal.
    ''' </summary>
    Friend Sub New(orientation As DRAVOLIOLayoutOrientation)
        _orientation = orientation
    End Sub

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Spacing(value As Single) As DRAVOLIOApplicationLayoutStackBuilder
        _spacing = DRAVOLIOApplicationLayoutPageBuilder.SafeNonNegative(value)
        Return Me
    End Function

    Public Function Spacing(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutStackBuilder
        _spacing = DRAVOLIOLayoutSpacingResolver.ResolveBase(value)
        Return Me
    End Function

    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend Function Padding(all As Single) As DRAVOLIOApplicationLayoutStackBuilder
        _padding = New DRAVOLIOLayoutInset(all)
        Return Me
    End Function

    Public Function Padding(value As DRAVOLIOLayoutSpacing) As DRAVOLIOApplicationLayoutStackBuilder
        _padding = DRAVOLIOLayoutSpacingResolver.ResolveInsetBase(value)
        Return Me
    End Function

    ''' <summary>
    ''' Stretch and HugContent only set the alignment passed to the stack node; each child entry is
    ''' still created with Stretch in Add.
    ''' </summary>
    Public Function Stretch() As DRAVOLIOApplicationLayoutStackBuilder
        _alignment = DRAVOLIOLayoutCrossAlignment.Stretch
        Return Me
    End Function

    ''' <summary>
    ''' HugContent maps to Start cross alignment.
    ''' </summary>
    Public Function HugContent() As DRAVOLIOApplicationLayoutStackBuilder
        _alignment = DRAVOLIOLayoutCrossAlignment.Start
        Return Me
    End Function

    Public Function EqualItemWidth() As DRAVOLIOApplicationLayoutStackBuilder
        _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualWidth
        Return Me
    End Function

    Public Function EqualItemSize() As DRAVOLIOApplicationLayoutStackBuilder
        _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.EqualSize
        Return Me
    End Function

    Public Function IntrinsicItemSize() As DRAVOLIOApplicationLayoutStackBuilder
        _groupSizingMode = DRAVOLIOLayoutGroupSizingMode.Intrinsic
        Return Me
    End Function

    ''' <summary>
    ''' Children are always added with Stretch; a Nothing control is ignored.
    ''' </summary>
    Public Function Add(control As DRAVOLIOControlBase, Optional sizeIntent As DRAVOLIOSize = Nothing) As DRAVOLIOApplicationLayoutStackBuilder
        If control IsNot Nothing Then
            _children.Add(New DRAVOLIOApplicationLayoutControlEntry(control, sizeIntent, DRAVOLIOLayoutCrossAlignment.Stretch))
        End If
        Return Me
    End Function

    ''' <summary>
    ''' Spacing and padding are scaled once and shared by both orientation branches.
    ''' </summary>
    Friend Function BuildNode(Optional sizeProfile As DRAVOLIOSizeProfile = Nothing) As DRAVOLIOLayoutNode
        Dim effectiveSizeProfile As DRAVOLIOSizeProfile = DRAVOLIOSizeProfile.Normalize(sizeProfile)
        Dim nodes As New List(Of DRAVOLIOLayoutNode)()
        For Each child As DRAVOLIOApplicationLayoutControlEntry In _children
            nodes.Add(child.BuildNode())
        Next

        Dim scaledSpacing As Single = DRAVOLIOLayoutSpacingResolver.ScaleLength(_spacing, effectiveSizeProfile)
        Dim scaledPadding As DRAVOLIOLayoutInset = DRAVOLIOLayoutSpacingResolver.ScaleInset(_padding, effectiveSizeProfile)

        ' Any orientation other than Horizontal builds a vertical stack. Main alignment is always
        ' Start in both branches.
        If _orientation = DRAVOLIOLayoutOrientation.Horizontal Then
            Return DRAVOLIOLayoutBuilder.StackHorizontal(nodes, scaledSpacing, scaledPadding, _alignment, _groupSizingMode, DRAVOLIOLayoutMainAlignment.Start)
        End If

        Return DRAVOLIOLayoutBuilder.StackVertical(nodes, scaledSpacing, scaledPadding, _alignment, _groupSizingMode, DRAVOLIOLayoutMainAlignment.Start)
    End Function

    ''' <summary>
    ''' Appends the stack's controls in the order they were added; a Nothing target is ignored.
    ''' </summary>
    Friend Sub CollectControls(target As IList(Of DRAVOLIOControlBase))
        If target Is Nothing Then Exit Sub
        For Each child As DRAVOLIOApplicationLayoutControlEntry In _children
            child.CollectControls(target)
        Next
    End Sub
End Class
End Namespace
