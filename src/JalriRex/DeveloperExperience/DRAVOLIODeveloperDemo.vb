' Builds a tabbed demo inside a host context. Attach builds every page once up front and then
' shows page 0. An 80 ms WinForms timer polls the tab control's SelectedIndex to switch pages.
' Page controls stay in the host for the demo's whole lifetime, and switching only toggles Visible
' and Enabled. While _buildingPageIndex names the page under construction, EnqueuePageControl
' records each control, its bounds and its page index; BuildAllPagesOnce then adds them all.
' Dispose stops the timer, then removes and disposes every page control and the tabs.
Imports JalriRex.Controls

Namespace JalriRex.DeveloperExperience

Public NotInheritable Class DRAVOLIODeveloperDemo
    Implements IDisposable

    Private ReadOnly _dravolio As DRAVOLIOContext
    Private ReadOnly _pages As List(Of DRAVOLIODemoPage)
    Private ReadOnly _allPageControls As New List(Of ControlsBase)()
    ''' <summary>
    ''' Keyed by page index, with one list created for each page before that page's builder runs.
    ''' </summary>
    Private ReadOnly _pageControls As New Dictionary(Of Integer, List(Of ControlsBase))()
    Private ReadOnly _queue As New List(Of QueuedControl)()
    Private ReadOnly _tabPollTimer As System.Windows.Forms.Timer

    Private _tabs As DRAVOLIOTabControl
    Private _selectedIndex As Integer = -1
    ''' <summary>
    ''' Stays at -1 outside BuildAllPagesOnce, and EnqueuePageControl refuses any call while it is
    ''' negative.
    ''' </summary>
    Private _buildingPageIndex As Integer = -1
    Private _disposed As Boolean

    Private Structure QueuedControl
        Public Control As ControlsBase
        Public Bounds As SkiaSharp.SKRect
        Public PageIndex As Integer
    End Structure

    Private Sub New(dravolio As DRAVOLIOContext)
        If dravolio Is Nothing Then Throw New ArgumentNullException(NameOf(dravolio))
        _dravolio = dravolio
        _pages = DRAVOLIODeveloperDemoBuilder.BuildPages(_dravolio)

        _tabPollTimer = New System.Windows.Forms.Timer()
        _tabPollTimer.Interval = 80
        AddHandler _tabPollTimer.Tick, AddressOf TabPollTimer_Tick
    End Sub

    ''' <summary>
    ''' This is the only way to create an instance. BuildShell runs on a fully constructed object
    ''' because page builders call back into EnqueuePageControl.
    ''' </summary>
    Public Shared Function Attach(dravolio As DRAVOLIOContext) As DRAVOLIODeveloperDemo
        Dim demo = New DRAVOLIODeveloperDemo(dravolio)
        demo.BuildShell()
        Return demo
    End Function

    Private Sub BuildShell()
        ' Titles are taken in page order, so tab index i selects _pages(i).
        _tabs = MASUI.Tabs(GetPageTitles())
        _tabs.BoundsLogical = DRAVOLIODeveloperDemoLayout.TabsBounds()
        _dravolio.Controls.Add(_tabs)

        BuildAllPagesOnce()
        ' _selectedIndex is still -1 here, so the guard against an unchanged index does not skip
        ' this first call. With zero pages, index 0 is out of range and nothing is shown.
        ShowPage(0)

        _tabPollTimer.Start()
        _dravolio.RequestInvalidate()
    End Sub

    Private Function GetPageTitles() As String()
        Dim titles = New List(Of String)()
        For Each page In _pages
            titles.Add(page.Title)
        Next
        Return titles.ToArray()
    End Function

    Private Sub BuildAllPagesOnce()
        _queue.Clear()
        _allPageControls.Clear()
        _pageControls.Clear()

        For i As Integer = 0 To _pages.Count - 1
            _pageControls(i) = New List(Of ControlsBase)()
            ' Content bounds are computed from the live viewport and DPI for each page.
            Dim contentBounds = DRAVOLIODeveloperDemoLayout.ContentBounds(_dravolio.Diagnostics.SurfaceViewportPx, _dravolio.Dpi)
            _buildingPageIndex = i
            Dim ctx = New DRAVOLIODemoPageContext(Me, contentBounds)
            _pages(i).Build(ctx)
        Next

        _buildingPageIndex = -1

        ' Controls are committed in queue order, which is page order and then add order within
        ' each page. Each starts hidden and disabled until ShowPage reveals its page.
        For Each q In _queue
            q.Control.BoundsLogical = q.Bounds
            q.Control.Visible = False
            q.Control.Enabled = False
            _dravolio.Controls.Add(q.Control)
            _allPageControls.Add(q.Control)
            _pageControls(q.PageIndex).Add(q.Control)
        Next

        _queue.Clear()
    End Sub

    Friend Sub EnqueuePageControl(control As ControlsBase, bounds As SkiaSharp.SKRect)
        If control Is Nothing Then Throw New ArgumentNullException(NameOf(control))
        If _buildingPageIndex < 0 Then Throw New InvalidOperationException("No page is currently being built.")

        _queue.Add(New QueuedControl() With {
            .Control = control,
            .Bounds = bounds,
            .PageIndex = _buildingPageIndex
        })
    End Sub

    Private Sub ShowPage(index As Integer)
        If _disposed Then Return
        If index < 0 OrElse index >= _pages.Count Then Return
        ' Returning on an unchanged index avoids re-toggling every control and redrawing when the
        ' timer sees no change.
        If _selectedIndex = index Then Return

        For Each key As Integer In _pageControls.Keys
            Dim visible = (key = index)
            For Each ctrl As ControlsBase In _pageControls(key)
                ctrl.Visible = visible
                ctrl.Enabled = visible
            Next
        Next

        _selectedIndex = index
        _dravolio.RequestInvalidate()
    End Sub

    Private Sub TabPollTimer_Tick(sender As Object, e As EventArgs)
        If _disposed OrElse _tabs Is Nothing Then Return
        Dim idx = _tabs.SelectedIndex
        ' If the index is out of range, such as -1, ShowPage returns without updating
        ' _selectedIndex, so the same check repeats on every tick.
        If idx <> _selectedIndex Then
            ShowPage(idx)
        End If
    End Sub

    Private Sub ClearAllPages()
        For Each ctrl In _allPageControls
            ' Each control is removed from the host before it is disposed. Any exception from
            ' Dispose is discarded so the loop still reaches the remaining controls.
            _dravolio.Controls.Remove(ctrl)
            Try
                ctrl.Dispose()
            Catch
            End Try
        Next

        _allPageControls.Clear()
        _pageControls.Clear()
        _queue.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Repeat calls return here, so Dispose can run more than once.
        If _disposed Then Return
        _disposed = True

        ' _disposed is already set, so any tick still pending returns early. The handler is then
        ' detached and the timer released.
        _tabPollTimer.Stop()
        RemoveHandler _tabPollTimer.Tick, AddressOf TabPollTimer_Tick
        _tabPollTimer.Dispose()

        ClearAllPages()

        If _tabs IsNot Nothing Then
            _dravolio.Controls.Remove(_tabs)
            Try
                _tabs.Dispose()
            Catch
            End Try
            _tabs = Nothing
        End If
    End Sub
End Class

End Namespace
