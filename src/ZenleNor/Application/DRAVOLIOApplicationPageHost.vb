' Keeps an ordered set of page registrations, tracks which one is current, and lays out the owning
' window's application surface. That surface holds a navigation tree, a title and description, and
' the current page's built content in the workspace. Registering, clearing, navigating and the
' With* settings change state first and then, only once Show has run, call ApplyPageHostSurface to
' lay out the whole surface again. The navigation tree and any bound navigation rails are rebuilt
' from _pages and kept in step with _currentPageId, and two reentrancy flags stop their selection
' events from looping back into NavigateTo. Dispose detaches every handler, drops cached pages and
' disposes the three controls the host creates.
Imports ZenleNor.Components
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout

Namespace ZenleNor.Application

    ''' <summary>
    ''' Application 窗口中的页面集合宿主。页面由 Application 注册和构建，窗口只负责挂载与切换 Workspace surface。
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationPageHost
        Implements IDisposable

        Private ReadOnly _window As DRAVOLIOApplicationWindow
        Private ReadOnly _pages As New List(Of DRAVOLIOApplicationPageRegistration)()
        ''' <summary>
        ''' Lookup by normalized page id that ignores case, so "Home" and "home" collide on
        ''' registration and either casing navigates to the same page; _pages keeps registration
        ''' order for the tree and rails.
        ''' </summary>
        Private ReadOnly _pageById As New Dictionary(Of String, DRAVOLIOApplicationPageRegistration)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _navigationTree As DRAVOLIOTreeView
        ''' <summary>
        ''' Maps each page node created by RebuildNavigationTree back to its page id; group folder
        ''' nodes are not in it, so selecting a folder navigates nowhere.
        ''' </summary>
        Private ReadOnly _nodePageIds As New Dictionary(Of DRAVOLIOTreeNode, String)
        ''' <summary>
        ''' One entry per bound rail, holding the exact delegate added to it so that the same
        ''' delegate can be removed later.
        ''' </summary>
        Private ReadOnly _navigationRailBindings As New List(Of NavigationRailBinding)()
        Private ReadOnly _pageTitle As DRAVOLIOTitle
        Private ReadOnly _pageDescription As DRAVOLIOLabel
        ''' <summary>
        ''' Empty means no current page; it is changed by RegisterPage (first page only),
        ''' NavigateTo, Show, ClearPages and Dispose.
        ''' </summary>
        Private _currentPageId As String = String.Empty
        ''' <summary>
        ''' False until Show; while false, state changes skip the layout pass and Refresh returns
        ''' False.
        ''' </summary>
        Private _isShown As Boolean
        Private _navigationVisible As Boolean = True
        Private _regionBackgroundsVisible As Boolean = True
        Private _rhythm As DRAVOLIOApplicationSurfaceRhythm = DRAVOLIOApplicationSurfaceRhythm.Comfortable
        Private _navigationSize As DRAVOLIOApplicationSurfaceSideSize = DRAVOLIOApplicationSurfaceSideSize.Default
        ''' <summary>
        ''' Set while the host itself changes the tree selection, so the resulting
        ''' SelectedNodeChanged is ignored instead of re-entering NavigateTo.
        ''' </summary>
        Private _updatingNavigationSelection As Boolean
        ''' <summary>
        ''' Same guard for rails: set while the host repopulates or reselects rail items, so
        ''' SelectedItemChanged does not trigger navigation.
        ''' </summary>
        Private _updatingNavigationRailSelection As Boolean
        Private _disposed As Boolean

        ''' <summary>
        ''' Creates the three controls the host owns and later disposes: a full-width tree without
        ''' node icons, a title with a divider, and a secondary body label capped at three lines.
        ''' Only the tree's selection event is subscribed here; rails are hooked later through
        ''' BindNavigationRail.
        ''' </summary>
        Friend Sub New(ByVal window As DRAVOLIOApplicationWindow)
            If window Is Nothing Then
                Throw New ArgumentNullException(NameOf(window))
            End If

            _window = window
            _navigationTree = DRAVOLIOTreeView.Create().
                WithoutNodeIcons().
                WithSize(DRAVOLIOSize.FillWidth)
            _pageTitle = DRAVOLIOTitle.Create(String.Empty).
                WithDivider(True).
                WithSize(DRAVOLIOSize.FillWidth)
            _pageDescription = DRAVOLIOLabel.Create(String.Empty).
                WithSize(DRAVOLIOSize.FillWidth)
            _pageDescription.LabelVariant = DRAVOLIOLabelVariant.Body
            _pageDescription.TextRole = DRAVOLIOLabelTextRole.Secondary
            _pageDescription.MultiLine = True
            _pageDescription.VerticalAlignment = DRAVOLIOVerticalAlignment.Top
            _pageDescription.MaxLines = 3

            AddHandler _navigationTree.SelectedNodeChanged, AddressOf NavigationTree_SelectedNodeChanged
        End Sub

        Public Event CurrentPageChanged As EventHandler

        Public ReadOnly Property PageCount As Integer
            Get
                Return _pages.Count
            End Get
        End Property

        Public ReadOnly Property CurrentPageId As String
            Get
                Return _currentPageId
            End Get
        End Property

        Public ReadOnly Property CurrentPageTitle As String
            Get
                Dim page = ResolveCurrentPage()
                Return If(page Is Nothing, String.Empty, page.Title)
            End Get
        End Property

        Public ReadOnly Property CurrentPageDescription As String
            Get
                Dim page = ResolveCurrentPage()
                Return If(page Is Nothing, String.Empty, page.Description)
            End Get
        End Property

        Public ReadOnly Property IsShown As Boolean
            Get
                Return _isShown
            End Get
        End Property

        ''' <summary>
        ''' The registration trims id, title, group and description, turning null into empty. A
        ''' blank id or title, or a null build action, throws ArgumentException; an id equal to an
        ''' existing one, ignoring case, throws InvalidOperationException before anything is stored.
        ''' The build action is not run here but lazily in GetOrBuildPage during layout.
        ''' </summary>
        Public Function RegisterPage(ByVal pageId As String,
                                     ByVal title As String,
                                     ByVal buildPage As Action(Of DRAVOLIOApplicationLayoutPageBuilder),
                                     Optional ByVal groupName As String = Nothing,
                                     Optional ByVal description As String = Nothing) As DRAVOLIOApplicationPageHost
            Dim page = New DRAVOLIOApplicationPageRegistration(pageId, title, groupName, description, buildPage)
            If Not page.IsValid Then
                Throw New ArgumentException("A DRAVOLIOApplicationWindow page requires page id, title, and build action.", NameOf(pageId))
            End If
            If _pageById.ContainsKey(page.PageId) Then
                Throw New InvalidOperationException("A DRAVOLIOApplicationWindow page is already registered: " & page.PageId)
            End If

            _pageById.Add(page.PageId, page)
            _pages.Add(page)
            ' The first registered page becomes current; later registrations leave the current
            ' page alone, and CurrentPageChanged is not raised for this implicit choice.
            If _currentPageId.Length = 0 Then
                _currentPageId = page.PageId
            End If

            ' Tree and rails are rebuilt from scratch so the new page appears in registration
            ' order under its group folder.
            RebuildNavigationTree()
            RebuildNavigationRailBindings()
            If _isShown Then
                ApplyPageHostSurface()
            End If

            Return Me
        End Function

        ''' <summary>
        ''' Cached built pages are dropped before the lists are emptied. Rail bindings stay attached
        ''' but are repopulated with no items, and CurrentPageChanged is not raised even though no
        ''' page is current afterwards.
        ''' </summary>
        Public Function ClearPages() As DRAVOLIOApplicationPageHost
            For Each page In _pages
                page.InvalidateCachedPage()
            Next

            _pages.Clear()
            _pageById.Clear()
            _nodePageIds.Clear()
            _navigationTree.ClearNodes()
            _currentPageId = String.Empty
            RebuildNavigationRailBindings()

            ' With no current page, ApplyPageHostSurface shows its placeholder title and
            ' description.
            If _isShown Then
                ApplyPageHostSurface()
            End If

            Return Me
        End Function

        Public Function ContainsPage(ByVal pageId As String) As Boolean
            ' The id is trimmed before lookup, so " home " matches a page registered as "Home".
            Dim key As String = DRAVOLIOApplicationPageRegistration.NormalizePageId(pageId)
            Return _pageById.ContainsKey(key)
        End Function

        ''' <summary>
        ''' Returns False for a blank or unknown id without touching state; otherwise it returns the
        ''' layout result when shown, or True when not shown. Navigating to the page that is already
        ''' current still resyncs selection and lays out again, but keeps its cached page and raises
        ''' no event.
        ''' </summary>
        Public Function NavigateTo(ByVal pageId As String) As Boolean
            Dim key As String = DRAVOLIOApplicationPageRegistration.NormalizePageId(pageId)
            If key.Length = 0 OrElse Not _pageById.ContainsKey(key) Then
                Return False
            End If

            Dim previousPage = ResolveCurrentPage()
            Dim changed As Boolean = Not String.Equals(_currentPageId, key, StringComparison.OrdinalIgnoreCase)
            ' The page being left loses its cached builder, so returning to it later runs its
            ' build action again.
            If changed AndAlso previousPage IsNot Nothing Then
                previousPage.InvalidateCachedPage()
            End If
            ' The registered id is kept, not the caller's casing: bound rails match keys exactly.
            _currentPageId = _pageById(key).PageId
            ' Selection is synced before layout; the reentrancy flags make the tree and rail
            ' change events return early, so they cannot recurse into NavigateTo.
            SyncNavigationSelection()
            SyncNavigationRailBindings()

            ' When not shown only state changes; the surface is built on the next Show.
            Dim applied As Boolean = If(_isShown, ApplyPageHostSurface(), True)
            If changed Then
                ' Raised after the layout pass, so when shown, handlers see the new page already
                ' applied.
                RaiseEvent CurrentPageChanged(Me, EventArgs.Empty)
            End If

            Return applied
        End Function

        ''' <summary>
        ''' Picks the first registered page if none is current, marks the host shown, and rebuilds
        ''' tree and rails before laying out. Calling it again repeats the rebuild and layout.
        ''' Returns the result of ApplyPageHostSurface.
        ''' </summary>
        Public Function Show() As Boolean
            If _currentPageId.Length = 0 AndAlso _pages.Count > 0 Then
                _currentPageId = _pages(0).PageId
            End If

            _isShown = True
            RebuildNavigationTree()
            RebuildNavigationRailBindings()
            Return ApplyPageHostSurface()
        End Function

        Public Function Refresh() As Boolean
            If Not _isShown Then Return False
            Return ApplyPageHostSurface()
        End Function

        ''' <summary>
        ''' Each With* setter stores its value and lays out again at once only when shown,
        ''' discarding the layout result; before Show the value is simply used by the first layout.
        ''' </summary>
        Public Function WithNavigationVisible(ByVal visible As Boolean) As DRAVOLIOApplicationPageHost
            _navigationVisible = visible
            If _isShown Then
                ApplyPageHostSurface()
            End If
            Return Me
        End Function

        Public Function WithRegionBackgrounds(ByVal visible As Boolean) As DRAVOLIOApplicationPageHost
            _regionBackgroundsVisible = visible
            If _isShown Then
                ApplyPageHostSurface()
            End If
            Return Me
        End Function

        Public Function WithRhythm(ByVal rhythm As DRAVOLIOApplicationSurfaceRhythm) As DRAVOLIOApplicationPageHost
            _rhythm = rhythm
            If _isShown Then
                ApplyPageHostSurface()
            End If
            Return Me
        End Function

        Public Function WithNavigationSize(ByVal size As DRAVOLIOApplicationSurfaceSideSize) As DRAVOLIOApplicationPageHost
            _navigationSize = size
            If _isShown Then
                ApplyPageHostSurface()
            End If
            Return Me
        End Function

        ''' <summary>
        ''' A null rail is ignored. Binding the same rail again first removes its earlier handler,
        ''' so each rail has at most one binding. The lambda captures the rail so the handler knows
        ''' which rail fired; the delegate is stored because RemoveHandler needs that same instance.
        ''' The rail is filled with all pages right away.
        ''' </summary>
        Public Function BindNavigationRail(ByVal rail As DRAVOLIONavigationRail) As DRAVOLIOApplicationPageHost
            If rail Is Nothing Then
                Return Me
            End If

            ReleaseNavigationRailBinding(rail)
            Dim handler As EventHandler = Sub(sender As Object, e As EventArgs) NavigationRail_SelectedItemChanged(rail)
            AddHandler rail.SelectedItemChanged, handler
            _navigationRailBindings.Add(New NavigationRailBinding(rail, handler))
            RebuildNavigationRailBinding(rail)
            Return Me
        End Function

        ''' <summary>
        ''' Updates the owned title and description from the current page, or placeholder text when
        ''' none is current. It then has the window's controls lay out the whole surface: chrome
        ''' settings, an optional navigation region with the tree, and a workspace with the title,
        ''' the description when non-empty and the current page's content. Returns the layout call's
        ''' result.
        ''' </summary>
        Private Function ApplyPageHostSurface() As Boolean
            Dim currentPage = ResolveCurrentPage()
            _pageTitle.Text = If(currentPage Is Nothing, "DRAVOLIOApplication Pages", currentPage.Title)
            _pageDescription.Text = If(currentPage Is Nothing,
                                       "Register pages, then navigate inside this window through the Application workspace host.",
                                       currentPage.Description)

            Return _window.Controls.LayoutApplicationSurface(
                Sub(surface)
                    surface.ApplicationChrome(_window.Shell).
                        Rhythm(_rhythm).
                        ShowRegionBackgrounds(_regionBackgroundsVisible).
                        SidebarSize(_navigationSize).
                        CommandBarMainAreaTop().
                        FooterMainAreaBottom()

                    If _navigationVisible Then
                        surface.Navigation(
                            Sub(navigationPage)
                                navigationPage.Spacing(DRAVOLIOLayoutSpacing.Small).
                                    Padding(DRAVOLIOLayoutSpacing.Small).
                                    FullWidth(_navigationTree, DRAVOLIOSize.FillWidth)
                            End Sub)
                    End If

                    surface.Workspace(
                        Sub(workspacePage)
                            ' The scroll key is built from the current page id, so each page
                            ' passes a different key; with no current page only the fixed prefix
                            ' is passed.
                            workspacePage.EnableVerticalScrollInternal("DRAVOLIOApplicationWindow.Pages.Workspace." & _currentPageId).
                                Spacing(DRAVOLIOLayoutSpacing.Large).
                                Padding(DRAVOLIOLayoutSpacing.Large).
                                FullWidth(_pageTitle, DRAVOLIOSize.FillWidth)
                            ' A page registered without a description gets no description row,
                            ' because its normalized description is an empty string.
                            If _pageDescription.Text.Length > 0 Then
                                workspacePage.FullWidth(_pageDescription, DRAVOLIOSize.FillWidth)
                            End If
                            If currentPage IsNot Nothing Then
                                ' The page's build action runs here only when it has no cached
                                ' builder or the cached one holds a disposed control.
                                workspacePage.IncludePage(currentPage.GetOrBuildPage())
                            End If
                        End Sub)
                End Sub)
        End Function

        ''' <summary>
        ''' Returns Nothing when no page is current or when the current id is not registered.
        ''' </summary>
        Private Function ResolveCurrentPage() As DRAVOLIOApplicationPageRegistration
            If _currentPageId.Length = 0 Then Return Nothing

            Dim page As DRAVOLIOApplicationPageRegistration = Nothing
            If _pageById.TryGetValue(_currentPageId, page) Then
                Return page
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Recreates every node in registration order. Grouped pages go under one expanded root
        ''' folder per group name, matched ignoring case and created at the group's first page. For
        ''' example, pages A (group "Tools"), B (no group) and C (group "tools") give the roots
        ''' Tools[A, C] and B. Selection is re-synced afterwards.
        ''' </summary>
        Private Sub RebuildNavigationTree()
            _nodePageIds.Clear()
            _navigationTree.ClearNodes()

            Dim folderNodes As New Dictionary(Of String, DRAVOLIOTreeNode)(StringComparer.OrdinalIgnoreCase)
            For Each page In _pages
                Dim parent As DRAVOLIOTreeNode = Nothing
                If page.GroupName.Length > 0 Then
                    If Not folderNodes.TryGetValue(page.GroupName, parent) Then
                        parent = _navigationTree.AddRoot(page.GroupName)
                        parent.IsExpanded = True
                        folderNodes.Add(page.GroupName, parent)
                    End If

                    Dim node = parent.AddChild(page.Title)
                    node.Tag = page.PageId
                    _nodePageIds(node) = page.PageId
                Else
                    Dim node = _navigationTree.AddRoot(page.Title)
                    node.Tag = page.PageId
                    _nodePageIds(node) = page.PageId
                End If
            Next

            SyncNavigationSelection()
        End Sub

        ''' <summary>
        ''' Selects the first node whose page id matches the current one. The tree is left alone if
        ''' that node is already selected or if no node matches, for example when no page is
        ''' current.
        ''' </summary>
        Private Sub SyncNavigationSelection()
            If _updatingNavigationSelection Then Return

            _updatingNavigationSelection = True
            Try
                For Each pair In _nodePageIds
                    If Not String.Equals(pair.Value, _currentPageId, StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If
                    If ReferenceEquals(_navigationTree.SelectedNode, pair.Key) Then
                        Return
                    End If
                    _navigationTree.SelectedNode = pair.Key
                    Return
                Next
            Finally
                _updatingNavigationSelection = False
            End Try
        End Sub

        Private Sub RebuildNavigationRailBindings()
            For Each binding In _navigationRailBindings
                RebuildNavigationRailBinding(binding.Rail)
            Next
        End Sub

        ''' <summary>
        ''' Clears the rail and adds one item per page, keyed by page id; grouped pages are labelled
        ''' "Group / Title", so group "Tools" and title "Export" give "Tools / Export". The flag is
        ''' held throughout so that clearing and reselecting do not trigger navigation.
        ''' </summary>
        Private Sub RebuildNavigationRailBinding(ByVal rail As DRAVOLIONavigationRail)
            If rail Is Nothing Then Return

            _updatingNavigationRailSelection = True
            Try
                rail.ClearItems()
                For Each page In _pages
                    Dim label As String = If(page.GroupName.Length > 0, page.GroupName & " / " & page.Title, page.Title)
                    rail.AddItem(page.PageId, label, Nothing, Nothing)
                Next

                If _currentPageId.Length > 0 Then
                    rail.SelectItem(_currentPageId)
                End If
            Finally
                _updatingNavigationRailSelection = False
            End Try
        End Sub

        ''' <summary>
        ''' Only moves the selection on each bound rail without rebuilding items, and is skipped
        ''' when a rail update is already in progress.
        ''' </summary>
        Private Sub SyncNavigationRailBindings()
            If _updatingNavigationRailSelection Then Return

            _updatingNavigationRailSelection = True
            Try
                For Each binding In _navigationRailBindings
                    If binding.Rail Is Nothing OrElse _currentPageId.Length = 0 Then
                        Continue For
                    End If

                    binding.Rail.SelectItem(_currentPageId)
                Next
            Finally
                _updatingNavigationRailSelection = False
            End Try
        End Sub

        ''' <summary>
        ''' Walks backward so RemoveAt does not skip entries, and removes every binding for the rail
        ''' rather than just the first.
        ''' </summary>
        Private Sub ReleaseNavigationRailBinding(ByVal rail As DRAVOLIONavigationRail)
            If rail Is Nothing Then Return

            For i = _navigationRailBindings.Count - 1 To 0 Step -1
                Dim binding = _navigationRailBindings(i)
                If Not ReferenceEquals(binding.Rail, rail) Then Continue For

                RemoveHandler rail.SelectedItemChanged, binding.Handler
                _navigationRailBindings.RemoveAt(i)
            Next
        End Sub

        ''' <summary>
        ''' Ignores events raised during the host's own rail updates and blank keys; an unknown key
        ''' makes NavigateTo return False with no change.
        ''' </summary>
        Private Sub NavigationRail_SelectedItemChanged(ByVal rail As DRAVOLIONavigationRail)
            If _updatingNavigationRailSelection OrElse rail Is Nothing Then Return

            Dim key As String = DRAVOLIOApplicationPageRegistration.NormalizePageId(rail.SelectedItemKey)
            If key.Length = 0 Then Return

            NavigateTo(key)
        End Sub

        ''' <summary>
        ''' Only nodes mapped to a page navigate; folder nodes and a cleared selection are ignored.
        ''' </summary>
        Private Sub NavigationTree_SelectedNodeChanged(ByVal sender As Object, ByVal e As EventArgs)
            If _updatingNavigationSelection Then Return

            Dim node = _navigationTree.SelectedNode
            If node Is Nothing Then Return

            Dim pageId As String = Nothing
            If _nodePageIds.TryGetValue(node, pageId) Then
                NavigateTo(pageId)
            End If
        End Sub

        ''' <summary>
        ''' Runs once. Each step that calls into other objects is wrapped, so a failure goes to
        ''' DRAVOLIOExceptionSilencer and the rest of the cleanup still runs. Handlers are removed
        ''' first so no selection event can navigate during teardown. The window's retained layout
        ''' is released before the owned controls are disposed, and no CurrentPageChanged is raised.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                RemoveHandler _navigationTree.SelectedNodeChanged, AddressOf NavigationTree_SelectedNodeChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
            End Try

            For i = _navigationRailBindings.Count - 1 To 0 Step -1
                Dim binding = _navigationRailBindings(i)
                If binding Is Nothing OrElse binding.Rail Is Nothing Then
                    Continue For
                End If

                Try
                    RemoveHandler binding.Rail.SelectedItemChanged, binding.Handler
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
            Next
            _navigationRailBindings.Clear()

            For Each page In _pages
                page.InvalidateCachedPage()
            Next

            Try
                _window.Controls.ReleaseRetainedLayoutForDirectMutationInternal()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOApplicationPageHost.Dispose.RetainedLayout")
            End Try

            _pages.Clear()
            _pageById.Clear()
            _nodePageIds.Clear()
            _currentPageId = String.Empty
            _isShown = False

            DisposeOwnedPageHostControl(_navigationTree, "NavigationTree")
            DisposeOwnedPageHostControl(_pageTitle, "PageTitle")
            DisposeOwnedPageHostControl(_pageDescription, "PageDescription")
        End Sub

        ''' <summary>
        ''' Disposes one control created in the constructor and swallows any exception under a
        ''' context tag built from ownerName.
        ''' </summary>
        Private Shared Sub DisposeOwnedPageHostControl(ByVal control As DRAVOLIOControlBase, ByVal ownerName As String)
            If control Is Nothing Then Return
            Try
                control.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "DRAVOLIOApplicationPageHost.Dispose." & If(ownerName, "Control"))
            End Try
        End Sub

        ''' <summary>
        ''' Pairs a rail with the exact delegate added to its SelectedItemChanged, so
        ''' ReleaseNavigationRailBinding and Dispose can remove that same delegate.
        ''' </summary>
        Private NotInheritable Class NavigationRailBinding
            Friend ReadOnly Property Rail As DRAVOLIONavigationRail
            Friend ReadOnly Property Handler As EventHandler

            Friend Sub New(ByVal rail As DRAVOLIONavigationRail, ByVal handler As EventHandler)
                Me.Rail = rail
                Me.Handler = handler
            End Sub
        End Class

    End Class

End Namespace
