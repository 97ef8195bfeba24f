' Builds layout trees for whole screens and pages by turning optional controls or existing layout
' nodes into dock items, then handing them to DRAVOLIOComposition.Dock or to a
' DRAVOLIOScreenRegionLayoutNode. There are two routes. The Application* methods wrap each
' argument in a DRAVOLIOScreenRegion tagged with a role, and that region later chooses its own
' dock side and size policy. The Dock, DockNodes, AppShell and ContentShell methods choose the
' dock side and size policy directly. The private Add* helpers drop null arguments, so callers can
' fill any subset of slots. The command-bar helpers read DRAVOLIORuntimeSizeProfileService.Current
' on each call, so spacing and padding follow the profile current at that moment.
Imports System
Imports System.ComponentModel
Imports System.Collections.Generic
Imports System.Linq
Imports ZenleNor.Controls
Imports ZenleNor.Layout
Imports SkiaSharp

Namespace ZenleNor.Composition

    ''' <summary>
    ''' Additional screen and page composition helpers.
    ''' </summary>
    <EditorBrowsable(EditorBrowsableState.Advanced)>
    Friend NotInheritable Class DRAVOLIOScreen

        ''' <summary>
        ''' Private constructor with no body; the class is used only through its shared methods.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Creates a semantic multi-region dock.
        ''' </summary>
        Friend Shared Function Dock(
            ByVal children As IEnumerable(Of DRAVOLIOLayoutItem),
            Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode

            ' Passes the children through untouched: unlike Regions, this overload does not filter
            ' nulls in the sequence or fill in default size policies.
            Return DRAVOLIOComposition.Dock(children, padding)
        End Function

        ''' <summary>
        ''' Creates a semantic screen dock from typed screen regions.
        ''' </summary>
        Friend Shared Function Regions(
            ByVal screenRegions As IEnumerable(Of DRAVOLIOScreenRegion),
            Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode

            ' Regions are converted one by one, so each region's role picks its own dock side and
            ' default sizes in ToLayoutItem. A null sequence gives an empty item list and so a
            ' dock with no children.
            Dim items As New List(Of DRAVOLIOLayoutItem)()

            If screenRegions IsNot Nothing Then
                For Each currentRegion As DRAVOLIOScreenRegion In screenRegions
                    ' Null entries are skipped, so callers may pass sparse sequences.
                    If currentRegion Is Nothing Then Continue For
                    items.Add(currentRegion.ToLayoutItem())
                Next
            End If

            ' Items keep the order of the input sequence. For the Application and ApplicationNodes
            ' builders that order is header, command, navigation, content, inspector, footer.
            Return DRAVOLIOComposition.Dock(items.ToArray(), padding)
        End Function

        ''' <summary>
        ''' Creates a screen region layout node from typed screen regions.
        ''' </summary>
        Friend Shared Function RegionLayout(
            ByVal screenRegions As IEnumerable(Of DRAVOLIOScreenRegion),
            Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode

            ' Unlike Regions, the regions are handed over as they are, with no null filtering or
            ' conversion to dock items in this method.
            Return New DRAVOLIOScreenRegionLayoutNode(screenRegions, padding)
        End Function

        ''' <summary>
        ''' Creates the command actions layout for a screen command region.
        ''' </summary>
        Friend Shared Function CommandActions(
            ByVal actions As IEnumerable(Of DRAVOLIOControlBase)) As IMASLayoutNode

            ' The spacing comes from this profile snapshot. The background padding is resolved
            ' through CommandBackgroundPadding, which reads the current profile a second time.
            Dim profile As DRAVOLIOSizeProfile = DRAVOLIORuntimeSizeProfileService.Current
            Return New DRAVOLIOCommandActionsLayoutNode(
                actions,
                DRAVOLIOScreenRegionLayoutTokens.ResolveCommandActionSpacing(profile),
                CommandBackgroundPadding())
        End Function

        ''' <summary>
        ''' Kept as its own method so the command actions layout and CommandBackgroundBounds resolve
        ''' the same padding from the profile current at call time.
        ''' </summary>
        Friend Shared Function CommandBackgroundPadding() As DRAVOLIOLayoutThickness
            Return DRAVOLIOScreenRegionLayoutTokens.ResolveCommandBackgroundPadding(DRAVOLIORuntimeSizeProfileService.Current)
        End Function

        ''' <summary>
        ''' Computes the rectangle painted behind the command actions. Horizontally it is the padded
        ''' action bounds, widened to span a following workspace if one is given. When a workspace
        ''' follows, the bottom is pulled down to the workspace top minus the gap, and the top is
        ''' raised to keep the actions centred. Example: actions (100,40,300,60), padding 8 on every
        ''' side, workspace (0,80,800,600) and gap 4 give left min(92,0)=0, right max(308,800)=800,
        ''' bottom 80-4=76, centre 50, mirrored top 100-76=24, so the result is (0,24,800,76).
        ''' </summary>
        Friend Shared Function CommandBackgroundBounds(
            ByVal commandActionBounds As SKRect,
            ByVal followingWorkspaceBounds As SKRect,
            Optional ByVal followingApplicationSurfaceGap As Single = 0.0F) As SKRect

            ' With no action bounds there is nothing to back, so the empty rectangle is returned
            ' before the profile is read.
            If commandActionBounds.IsEmpty Then Return SKRect.Empty

            Dim padding As DRAVOLIOLayoutThickness = CommandBackgroundPadding()
            ' An empty workspace rectangle means no workspace follows; then only the padded action
            ' bounds are used.
            Dim hasWorkspace As Boolean = Not followingWorkspaceBounds.IsEmpty
            Dim left As Single = commandActionBounds.Left - padding.Left
            Dim right As Single = commandActionBounds.Right + padding.Right
            If hasWorkspace Then
                left = Math.Min(left, followingWorkspaceBounds.Left)
                right = Math.Max(right, followingWorkspaceBounds.Right)
            End If

            Dim bottom As Single = commandActionBounds.Bottom + padding.Bottom
            If hasWorkspace Then
                ' A negative gap is clamped to zero, so it can never push the bottom below the
                ' workspace top.
                Dim chainedBottom As Single = followingWorkspaceBounds.Top - Math.Max(0.0F, followingApplicationSurfaceGap)
                ' The chained bottom replaces the padded bottom whenever it lies below the
                ' actions, even when it is above the padded bottom. For example, actions ending at
                ' 60 with padding 8 and a chained bottom of 62 give 62, not 68. If the workspace
                ' starts at or above the actions' bottom, the padded bottom is kept.
                If chainedBottom > commandActionBounds.Bottom Then
                    bottom = chainedBottom
                End If
            End If

            Dim top As Single = commandActionBounds.Top - padding.Top
            Dim minimumTop As Single = top
            ' When the bottom extends below the actions, the top is mirrored around the action
            ' centre so the actions stay vertically centred. Math.Min keeps whichever top edge is
            ' higher, so the padded top is never cut back.
            If bottom > commandActionBounds.Bottom Then
                Dim actionCenter As Single = (commandActionBounds.Top + commandActionBounds.Bottom) / 2.0F
                Dim symmetricTop As Single = (2.0F * actionCenter) - bottom
                minimumTop = Math.Min(top, symmetricTop)
            End If

            ' A rectangle with no positive width or height is reported as empty rather than
            ' inverted.
            If right <= left OrElse bottom <= minimumTop Then Return SKRect.Empty
            Return New SKRect(left, minimumTop, right, bottom)
        End Function

        ''' <summary>
        ''' Creates a canonical application screen composition tree.
        ''' </summary>
        Friend Shared Function Application(
            Optional header As DRAVOLIOControlBase = Nothing,
            Optional command As DRAVOLIOControlBase = Nothing,
            Optional navigation As DRAVOLIOControlBase = Nothing,
            Optional content As DRAVOLIOControlBase = Nothing,
            Optional inspector As DRAVOLIOControlBase = Nothing,
            Optional footer As DRAVOLIOControlBase = Nothing,
            Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode

            ' Each non-null control becomes a region tagged with its role. Header and command both
            ' map to the top dock, in that order, and content becomes the filling centre.
            Dim screenRegions As New List(Of DRAVOLIOScreenRegion)()
            AddRegionControl(screenRegions, DRAVOLIOScreenRegionRole.Header, header)
            AddRegionControl(screenRegions, DRAVOLIOScreenRegionRole.Command, command)
            AddRegionControl(screenRegions, DRAVOLIOScreenRegionRole.Navigation, navigation)
            AddRegionControl(screenRegions, DRAVOLIOScreenRegionRole.Content, content)
            AddRegionControl(screenRegions, DRAVOLIOScreenRegionRole.Inspector, inspector)
            AddRegionControl(screenRegions, DRAVOLIOScreenRegionRole.Footer, footer)

            ' Goes through Regions, so placement and default sizes come from each region's role
            ' and not from arguments here.
            Return Regions(screenRegions.ToArray(), padding)
        End Function

        ''' <summary>
        ''' Creates a canonical application screen composition tree backed by a region layout node.
        ''' </summary>
        Friend Shared Function ApplicationRegionLayout(
            Optional header As DRAVOLIOControlBase = Nothing,
            Optional command As DRAVOLIOControlBase = Nothing,
            Optional navigation As DRAVOLIOControlBase = Nothing,
            Optional content As DRAVOLIOControlBase = Nothing,
            Optional inspector As DRAVOLIOControlBase = Nothing,
            Optional footer As DRAVOLIOControlBase = Nothing,
            Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode

            ' Builds the same region list as Application but hands it to RegionLayout instead of
            ' turning it into dock items.
            Dim screenRegions As New List(Of DRAVOLIOScreenRegion)()
            AddRegionControl(screenRegions, DRAVOLIOScreenRegionRole.Header, header)
            AddRegionControl(screenRegions, DRAVOLIOScreenRegionRole.Command, command)
            AddRegionControl(screenRegions, DRAVOLIOScreenRegionRole.Navigation, navigation)
            AddRegionControl(screenRegions, DRAVOLIOScreenRegionRole.Content, content)
            AddRegionControl(screenRegions, DRAVOLIOScreenRegionRole.Inspector, inspector)
            AddRegionControl(screenRegions, DRAVOLIOScreenRegionRole.Footer, footer)

            Return RegionLayout(screenRegions.ToArray(), padding)
        End Function

        ''' <summary>
        ''' Creates a canonical application screen composition tree backed by live layout nodes.
        ''' </summary>
        Friend Shared Function ApplicationNodes(
            Optional header As IMASLayoutNode = Nothing,
            Optional command As IMASLayoutNode = Nothing,
            Optional navigation As IMASLayoutNode = Nothing,
            Optional content As IMASLayoutNode = Nothing,
            Optional inspector As IMASLayoutNode = Nothing,
            Optional footer As IMASLayoutNode = Nothing,
            Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode

            ' Node-based counterpart of Application: AddRegionNode skips null nodes, and each
            ' region holds a layout node instead of a control.
            Dim screenRegions As New List(Of DRAVOLIOScreenRegion)()
            AddRegionNode(screenRegions, DRAVOLIOScreenRegionRole.Header, header)
            AddRegionNode(screenRegions, DRAVOLIOScreenRegionRole.Command, command)
            AddRegionNode(screenRegions, DRAVOLIOScreenRegionRole.Navigation, navigation)
            AddRegionNode(screenRegions, DRAVOLIOScreenRegionRole.Content, content)
            AddRegionNode(screenRegions, DRAVOLIOScreenRegionRole.Inspector, inspector)
            AddRegionNode(screenRegions, DRAVOLIOScreenRegionRole.Footer, footer)

            Return Regions(screenRegions.ToArray(), padding)
        End Function

        ''' <summary>
        ''' Creates a canonical application screen composition tree from layout nodes, backed by a region layout node.
        ''' </summary>
        Friend Shared Function ApplicationNodeRegionLayout(
            Optional header As IMASLayoutNode = Nothing,
            Optional command As IMASLayoutNode = Nothing,
            Optional navigation As IMASLayoutNode = Nothing,
            Optional content As IMASLayoutNode = Nothing,
            Optional inspector As IMASLayoutNode = Nothing,
            Optional footer As IMASLayoutNode = Nothing,
            Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode

            ' Node-based counterpart of ApplicationRegionLayout, with the same role order.
            Dim screenRegions As New List(Of DRAVOLIOScreenRegion)()
            AddRegionNode(screenRegions, DRAVOLIOScreenRegionRole.Header, header)
            AddRegionNode(screenRegions, DRAVOLIOScreenRegionRole.Command, command)
            AddRegionNode(screenRegions, DRAVOLIOScreenRegionRole.Navigation, navigation)
            AddRegionNode(screenRegions, DRAVOLIOScreenRegionRole.Content, content)
            AddRegionNode(screenRegions, DRAVOLIOScreenRegionRole.Inspector, inspector)
            AddRegionNode(screenRegions, DRAVOLIOScreenRegionRole.Footer, footer)

            Return RegionLayout(screenRegions.ToArray(), padding)
        End Function

        ''' <summary>
        ''' Creates a page/content region dock.
        ''' </summary>
        Friend Shared Function Dock(
            Optional top As DRAVOLIOControlBase = Nothing,
            Optional bottom As DRAVOLIOControlBase = Nothing,
            Optional left As DRAVOLIOControlBase = Nothing,
            Optional right As DRAVOLIOControlBase = Nothing,
            Optional content As DRAVOLIOControlBase = Nothing,
            Optional topHeight As DRAVOLIOSizePolicy = Nothing,
            Optional bottomHeight As DRAVOLIOSizePolicy = Nothing,
            Optional leftWidth As DRAVOLIOSizePolicy = Nothing,
            Optional rightWidth As DRAVOLIOSizePolicy = Nothing,
            Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode

            ' Items are added in a fixed order of top, bottom, left, right and centre, whatever
            ' arguments are given; a missing control leaves no item.
            Dim items As New List(Of DRAVOLIOLayoutItem)()

            ' Top and bottom slots carry only a height policy and pass Nothing for width; left and
            ' right carry only a width policy. An unset policy defaults to Auto.
            AddDockControl(
                items,
                top,
                DRAVOLIOLayoutDock.Top,
                Nothing,
                If(topHeight, DRAVOLIOSizePolicy.Auto()))

            AddDockControl(
                items,
                bottom,
                DRAVOLIOLayoutDock.Bottom,
                Nothing,
                If(bottomHeight, DRAVOLIOSizePolicy.Auto()))

            AddDockControl(
                items,
                left,
                DRAVOLIOLayoutDock.Left,
                If(leftWidth, DRAVOLIOSizePolicy.Auto()),
                Nothing)

            AddDockControl(
                items,
                right,
                DRAVOLIOLayoutDock.Right,
                If(rightWidth, DRAVOLIOSizePolicy.Auto()),
                Nothing)

            ' The centre always fills both directions with weight 1; this method offers no way to
            ' size it.
            AddDockControl(
                items,
                content,
                DRAVOLIOLayoutDock.Center,
                DRAVOLIOSizePolicy.Fill(1.0F),
                DRAVOLIOSizePolicy.Fill(1.0F))

            ' If every control is Nothing, the dock receives an empty item array.
            Return DRAVOLIOComposition.Dock(items.ToArray(), padding)
        End Function

        ''' <summary>
        ''' Creates a page/content region dock from already composed nodes.
        ''' </summary>
        Friend Shared Function DockNodes(
            Optional top As IMASLayoutNode = Nothing,
            Optional bottom As IMASLayoutNode = Nothing,
            Optional left As IMASLayoutNode = Nothing,
            Optional right As IMASLayoutNode = Nothing,
            Optional content As IMASLayoutNode = Nothing,
            Optional topHeight As DRAVOLIOSizePolicy = Nothing,
            Optional bottomHeight As DRAVOLIOSizePolicy = Nothing,
            Optional leftWidth As DRAVOLIOSizePolicy = Nothing,
            Optional rightWidth As DRAVOLIOSizePolicy = Nothing,
            Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode

            ' Mirrors the control-based Dock step by step, with AddDockNode wrapping existing
            ' layout nodes.
            Dim items As New List(Of DRAVOLIOLayoutItem)()

            AddDockNode(
                items,
                top,
                DRAVOLIOLayoutDock.Top,
                Nothing,
                If(topHeight, DRAVOLIOSizePolicy.Auto()))

            AddDockNode(
                items,
                bottom,
                DRAVOLIOLayoutDock.Bottom,
                Nothing,
                If(bottomHeight, DRAVOLIOSizePolicy.Auto()))

            AddDockNode(
                items,
                left,
                DRAVOLIOLayoutDock.Left,
                If(leftWidth, DRAVOLIOSizePolicy.Auto()),
                Nothing)

            AddDockNode(
                items,
                right,
                DRAVOLIOLayoutDock.Right,
                If(rightWidth, DRAVOLIOSizePolicy.Auto()),
                Nothing)

            AddDockNode(
                items,
                content,
                DRAVOLIOLayoutDock.Center,
                DRAVOLIOSizePolicy.Fill(1.0F),
                DRAVOLIOSizePolicy.Fill(1.0F))

            Return DRAVOLIOComposition.Dock(items.ToArray(), padding)
        End Function

        ''' <summary>
        ''' Creates a typical application shell region dock.
        ''' </summary>
        Friend Shared Function AppShell(
            Optional topBar As DRAVOLIOControlBase = Nothing,
            Optional sidebar As DRAVOLIOControlBase = Nothing,
            Optional content As DRAVOLIOControlBase = Nothing,
            Optional topBarHeight As DRAVOLIOSizePolicy = Nothing,
            Optional sidebarWidth As DRAVOLIOSizePolicy = Nothing,
            Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode

            ' The app shell is the page dock with only the top, left and centre slots used; bottom
            ' and right stay empty.
            Return Dock(
                top:=topBar,
                left:=sidebar,
                content:=content,
                topHeight:=If(topBarHeight, DRAVOLIOSizePolicy.Auto()),
                leftWidth:=If(sidebarWidth, DRAVOLIOSizePolicy.Auto()),
                padding:=padding)
        End Function

        ''' <summary>
        ''' Creates a typical top/content/bottom page shell.
        ''' </summary>
        Friend Shared Function ContentShell(
            Optional top As DRAVOLIOControlBase = Nothing,
            Optional content As DRAVOLIOControlBase = Nothing,
            Optional bottom As DRAVOLIOControlBase = Nothing,
            Optional topHeight As DRAVOLIOSizePolicy = Nothing,
            Optional bottomHeight As DRAVOLIOSizePolicy = Nothing,
            Optional padding As DRAVOLIOLayoutThickness = Nothing) As IMASLayoutNode

            ' Uses only the top, centre and bottom slots of the page dock.
            Return Dock(
                top:=top,
                bottom:=bottom,
                content:=content,
                topHeight:=If(topHeight, DRAVOLIOSizePolicy.Auto()),
                bottomHeight:=If(bottomHeight, DRAVOLIOSizePolicy.Auto()),
                padding:=padding)
        End Function

        Private Shared Sub AddDockControl(
            ByVal items As List(Of DRAVOLIOLayoutItem),
            ByVal control As DRAVOLIOControlBase,
            ByVal dockPosition As DRAVOLIOLayoutDock,
            ByVal width As DRAVOLIOSizePolicy,
            ByVal height As DRAVOLIOSizePolicy)

            ' Null controls are ignored, so every Dock slot is optional; a null list is ignored
            ' too.
            If items Is Nothing OrElse control Is Nothing Then Return

            ' Margin is left as Nothing and the key as an empty string, so page-dock items carry
            ' no margin or diagnostic key.
            items.Add(DRAVOLIOComposition.DockItem(
                control,
                dockPosition,
                width,
                height,
                Nothing,
                ""))
        End Sub

        Private Shared Sub AddDockNode(
            ByVal items As List(Of DRAVOLIOLayoutItem),
            ByVal node As IMASLayoutNode,
            ByVal dockPosition As DRAVOLIOLayoutDock,
            ByVal width As DRAVOLIOSizePolicy,
            ByVal height As DRAVOLIOSizePolicy)

            ' Same null handling as AddDockControl, applied to layout nodes.
            If items Is Nothing OrElse node Is Nothing Then Return

            items.Add(DRAVOLIOComposition.DockNodeItem(
                node,
                dockPosition,
                width,
                height,
                Nothing,
                ""))
        End Sub

        Private Shared Sub AddRegionControl(
            ByVal items As List(Of DRAVOLIOScreenRegion),
            ByVal role As DRAVOLIOScreenRegionRole,
            ByVal control As DRAVOLIOControlBase)

            ' Skipping nulls here matters because DRAVOLIOScreenRegion.FromControl throws on a
            ' null control.
            If items Is Nothing OrElse control Is Nothing Then Return

            ' Width, height and margin are left as Nothing, so the region fills in role-based
            ' defaults when converted: Fill for content, Auto otherwise.
            items.Add(DRAVOLIOScreenRegion.FromControl(
                role,
                control,
                Nothing,
                Nothing,
                Nothing,
                ""))
        End Sub

        Private Shared Sub AddRegionNode(
            ByVal items As List(Of DRAVOLIOScreenRegion),
            ByVal role As DRAVOLIOScreenRegionRole,
            ByVal node As IMASLayoutNode)

            ' Skipping nulls here matters because DRAVOLIOScreenRegion.FromNode throws on a null
            ' node.
            If items Is Nothing OrElse node Is Nothing Then Return

            items.Add(DRAVOLIOScreenRegion.FromNode(
                role,
                node,
                Nothing,
                Nothing,
                Nothing,
                ""))
        End Sub

    End Class

End Namespace
