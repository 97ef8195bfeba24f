Imports SkiaSharp
Imports JalriRex.Components
Imports JalriRex.Host
Imports JalriRex.Theming

Namespace JalriRex.DeveloperExperience
''' <summary>
''' Optional native window-chrome developer experience.
''' Enabling/configuring this service explicitly opts the surface into TopBarComponent; detaching or disabling it releases that component and wiring.
''' </summary>
Public NotInheritable Class DRAVOLIOWindowService
    Implements IDisposable

    Private ReadOnly _rootHost As JalriRex.Host.DRAVOLIOSkiaRootHost
    Private _topBar As JalriRex.Components.TopBarComponent
    ''' <summary>
    ''' Logical units, default 56. The setter clamps to at least 1, so 0 or -5 becomes 1.
    ''' </summary>
    Private _topBarHeightLogical As Single = 56.0F
    Private _disposed As Boolean

    Friend Sub New(rootHost As JalriRex.Host.DRAVOLIOSkiaRootHost)
        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
        _rootHost = rootHost
    End Sub

    Public ReadOnly Property HasTopBar As Boolean
        Get
            Return _topBar IsNot Nothing
        End Get
    End Property

    Public Property TopBarHeight As Single
        Get
            Return _topBarHeightLogical
        End Get
        Set(value As Single)
            _topBarHeightLogical = Math.Max(1.0F, value)
            _rootHost.RequestInvalidate()
        End Set
    End Property

    Public ReadOnly Property TopBar As JalriRex.Components.TopBarComponent
        Get
            Return _topBar
        End Get
    End Property

    ''' <summary>
    ''' Enables the native top bar for this surface and returns the live component instance.
    ''' This is an explicit opt-in and layering intent.
    ''' </summary>
    Public Function EnableTopBar(Optional title As String = "", Optional showLogo As Boolean = False, Optional attachNativeWindow As Boolean = True) As JalriRex.Components.TopBarComponent
        ThrowIfDisposed()
        ' Only the first call creates the bar and subscribes to rendering. Later calls reuse it,
        ' so the handler is never added twice.
        If _topBar Is Nothing Then
            _topBar = New JalriRex.Components.TopBarComponent()
            AddHandler _rootHost.RenderBeforeControls, AddressOf RootHost_RenderBeforeControls
            _rootHost.AttachTopBar(_topBar, AddressOf GetTopBarLogicalRect, attachNativeWindow)
        End If
        ' A blank or whitespace title takes the attached window's title instead. ShowLogo is
        ' assigned on every call, including repeat calls.
        If Not String.IsNullOrWhiteSpace(title) Then
            _topBar.Title = title
        Else
            _topBar.SyncTitleFromAttachedWindow()
        End If
        _topBar.ShowLogo = showLogo
        _rootHost.RequestInvalidate()
        Return _topBar
    End Function

    ''' <summary>
    ''' Configures the top bar drop-down menu model and explicitly enables the native top bar if needed.
    ''' </summary>
    Public Sub SetMenu(configure As Action(Of JalriRex.Components.DropDownMenu.DropDownMenuBuilder))
        ThrowIfDisposed()

        If configure Is Nothing Then
            Throw New ArgumentNullException(NameOf(configure))
        End If

        ' An existing bar is reused as is. Only when no bar exists is it enabled with default
        ' arguments, which shows no logo and takes the title from the window.
        Dim bar = If(_topBar, EnableTopBar())
        Dim builder = New JalriRex.Components.DropDownMenu.DropDownMenuBuilder()
        configure(builder)
        ' The whole model is replaced. If configure throws, the previous model stays.
        bar.MenuModel = builder.Build()
        _rootHost.RequestInvalidate()
    End Sub

    ''' <summary>
    ''' Disables/removes the native top bar component and releases its wiring from the surface.
    ''' </summary>
    Public Sub DisableTopBar()
        ' Does nothing when no bar exists. Each teardown step has its own Try, so one failing step
        ' still lets the rest run and the field be cleared.
        If _topBar Is Nothing Then Return
        Try
            RemoveHandler _rootHost.RenderBeforeControls, AddressOf RootHost_RenderBeforeControls
        Catch
        End Try
        Try
            _rootHost.DetachTopBar()
        Catch
        End Try
        Try
            _topBar.Dispose()
        Catch
        End Try
        _topBar = Nothing
        _rootHost.RequestInvalidate()
    End Sub

    ''' <summary>
    ''' Spans the full viewport width from its top edge. For example, a logical viewport of
    ''' (0,0)-(800,600) with height 56 gives (0,0)-(800,56).
    ''' </summary>
    Private Function GetTopBarLogicalRect() As SKRect
        Dim px As SKRect = _rootHost.GetSurfaceViewportPx(0.0F)
        Dim logical As SKRect = _rootHost.PxToLogical(px)
        Return New SKRect(logical.Left, logical.Top, logical.Right, logical.Top + _topBarHeightLogical)
    End Function

    Private Sub RootHost_RenderBeforeControls(canvas As SKCanvas, info As SKImageInfo, ctx As ThemeContext)
        If _disposed OrElse _topBar Is Nothing OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
        Dim logicalRect As SKRect = GetTopBarLogicalRect()
        Dim pxRect As SKRect = _rootHost.LogicalToPx(logicalRect)
        ' Time in seconds from Environment.TickCount, e.g. 12345 ms gives 12.345. TickCount wraps
        ' to negative after about 24.9 days.
        _topBar.Render(canvas, ctx, pxRect, CSng(Environment.TickCount / 1000.0))
    End Sub

    Private Sub ThrowIfDisposed()
        If _disposed Then
            Throw New ObjectDisposedException(NameOf(DRAVOLIOWindowService))
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        ' The flag is set before teardown, so the render handler stops drawing even if
        ' unsubscribing fails.
        _disposed = True
        DisableTopBar()
    End Sub
End Class
End Namespace
