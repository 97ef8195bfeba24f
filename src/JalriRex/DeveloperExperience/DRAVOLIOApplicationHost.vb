Option Explicit On
Option Strict On
Option Infer Off

Imports System
Imports System.Windows.Forms
Imports JalriRex.Host
Imports SkiaSharp

Namespace JalriRex.DeveloperExperience

    ''' <summary>
    ''' Options simples d'initialisation d'une application DRAVOLIO.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationOptions
        ''' <summary>
        ''' These defaults apply when Attach receives no options.
        ''' </summary>
        Public Property DockStyle As DockStyle = DockStyle.Fill
        Public Property AutoHookPointerInput As Boolean = True
        Public Property AutoSetup As Boolean = True
        Public Property EnableTopBar As Boolean = True
        Public Property TopBarTitle As String = ""
        Public Property ShowTopBarLogo As Boolean = False
    End Class

    ''' <summary>
    ''' Façade applicative DRAVOLIO.
    '''
    ''' Rôle :
    ''' - centraliser le montage SkiaSharp du client ;
    ''' - exposer DRAVOLIO sans SetThemeHost / InitToolTip explicite ;
    ''' - encapsuler le rebuild derrière un callback stable ;
    ''' - rester un point d'entrée, pas un framework lourd.
    '''
    ''' Usage recommandé :
    '''
    ''' Private _dravolio As DRAVOLIOApplicationHost
    '''
    ''' Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    '''     _dravolio = DRAVOLIOApplicationHost.Attach(
    '''         Me,
    '''         New DRAVOLIOApplicationOptions _
    '''         {
    '''             .TopBarTitle = "DRAVOLIO Demo",
    '''             .ShowTopBarLogo = False
    '''         },
    '''         AddressOf BuildApp,
    '''         AddressOf RebuildApp
    '''     )
    ''' End Sub
    '''
    ''' Private Sub RebuildApp()
    '''     _dravolio?.RequestInvalidate()
    ''' End Sub
    '''
    ''' Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
    '''     _dravolio?.Dispose()
    ''' End Sub
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationHost
        Implements IDisposable

        Private ReadOnly _owner As Form
        Private ReadOnly _options As DRAVOLIOApplicationOptions
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        Private ReadOnly _dravolio As DRAVOLIOContext
        Private ReadOnly _ctx As DRAVOLIOApplicationBuildContext
        Private ReadOnly _build As Action(Of DRAVOLIOApplicationBuildContext)
        Private ReadOnly _rebuild As Action(Of DRAVOLIOApplicationBuildContext)

        Private _disposed As Boolean
        Private _isSetup As Boolean
        Private _isBuilt As Boolean
        Private _isRebuilding As Boolean

        ''' <summary>
        ''' Private, so instances come only from Attach or AttachLazy. The build and rebuild
        ''' callbacks may be Nothing.
        ''' </summary>
        Private Sub New(owner As Form,
                        options As DRAVOLIOApplicationOptions,
                        build As Action(Of DRAVOLIOApplicationBuildContext),
                        rebuild As Action(Of DRAVOLIOApplicationBuildContext))

            If owner Is Nothing Then Throw New ArgumentNullException(NameOf(owner))

            _owner = owner
            _options = If(options, New DRAVOLIOApplicationOptions())
            _build = build
            _rebuild = rebuild

            ' Initialise les dépendances natives dès la création de l'hôte, avant Setup().
            DRAVOLIORuntimeBootstrap.EnsureNativeDependencies()

            ' RebuildCore is handed to the root host as its rebuild callback. It is the only place
            ' build and rebuild are invoked.
            _rootHost = New DRAVOLIOSkiaRootHost(
                _owner,
                _options.DockStyle,
                _options.AutoHookPointerInput,
                AddressOf RebuildCore)

            _dravolio = New DRAVOLIOContext(_rootHost)
            _ctx = New DRAVOLIOApplicationBuildContext(Me)

            ' Closing the form disposes the host, and an explicit Dispose after that does nothing.
            AddHandler _owner.FormClosed, AddressOf Owner_FormClosed
        End Sub

        ''' <summary>
        ''' Attache DRAVOLIO à une Form et exécute immédiatement Setup().
        ''' Le callback build est branché sur ThemeHost, donc rebuild se fera
        ''' automatiquement lors d'un changement de thème.
        ''' </summary>
        Public Shared Function Attach(owner As Form,
                                      Optional options As DRAVOLIOApplicationOptions = Nothing,
                                      Optional build As Action(Of DRAVOLIOApplicationBuildContext) = Nothing,
                                      Optional rebuild As Action(Of DRAVOLIOApplicationBuildContext) = Nothing) As DRAVOLIOApplicationHost
            ' Setup runs only when AutoSetup is True on the options actually used.
            Dim app As DRAVOLIOApplicationHost = New DRAVOLIOApplicationHost(owner, options, build, rebuild)
            If app._options.AutoSetup Then app.Setup()
            Return app
        End Function

        ''' <summary>
        ''' Variante sans setup automatique.
        ''' </summary>
        Public Shared Function AttachLazy(owner As Form,
                                          Optional options As DRAVOLIOApplicationOptions = Nothing,
                                          Optional build As Action(Of DRAVOLIOApplicationBuildContext) = Nothing,
                                          Optional rebuild As Action(Of DRAVOLIOApplicationBuildContext) = Nothing) As DRAVOLIOApplicationHost
            Dim opt As DRAVOLIOApplicationOptions = If(options, New DRAVOLIOApplicationOptions())
            ' This sets AutoSetup on the caller's own options object, so that instance stays False
            ' if it is reused later.
            opt.AutoSetup = False
            Return Attach(owner, opt, build, rebuild)
        End Function

        Public ReadOnly Property OwnerForm As Form
            Get
                ThrowIfDisposed()
                Return _owner
            End Get
        End Property

        Public ReadOnly Property RootHost As DRAVOLIOSkiaRootHost
            Get
                ThrowIfDisposed()
                Return _rootHost
            End Get
        End Property

        Public ReadOnly Property DRAVOLIO As DRAVOLIOContext
            Get
                ThrowIfDisposed()
                Return _dravolio
            End Get
        End Property

        ''' <summary>
        ''' IsSetup and IsBuilt stay readable after Dispose, while OwnerForm, RootHost and DRAVOLIO throw
        ''' ObjectDisposedException.
        ''' </summary>
        Public ReadOnly Property IsSetup As Boolean
            Get
                Return _isSetup
            End Get
        End Property

        Public ReadOnly Property IsBuilt As Boolean
            Get
                Return _isBuilt
            End Get
        End Property

        ''' <summary>
        ''' Setup appelle _RootHost.Setup().
        ''' </summary>
        Public Sub Setup()
            ThrowIfDisposed()
            If _isSetup Then Exit Sub
            ' The flag is set before the work runs, so if any later step throws, further calls
            ' still return immediately.
            _isSetup = True

            ' The top bar is enabled before the root host's Setup. A blank or whitespace title
            ' falls back to the form's Text.
            If _options.EnableTopBar Then
                Dim title As String = _options.TopBarTitle
                If String.IsNullOrWhiteSpace(title) Then title = _owner.Text
                _dravolio.Window.EnableTopBar(title, _options.ShowTopBarLogo, True)
            End If

            _rootHost.Setup()
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Ignored after Dispose instead of throwing.
        ''' </summary>
        Public Sub RequestInvalidate()
            If _disposed Then Exit Sub
            _rootHost.RequestInvalidate()
        End Sub

        Public Sub InvalidateNow()
            If _disposed Then Exit Sub
            _rootHost.InvalidateNow()
        End Sub

        Private Sub RebuildCore()
            ' Re-entry guard: a rebuild requested while build or rebuild is running is dropped,
            ' not queued.
            If _disposed OrElse _isRebuilding Then Exit Sub

            _isRebuilding = True
            Try
                ' The first call runs build and then rebuild in the same pass. _isBuilt is set
                ' before build, so a build that throws is not retried.
                If Not _isBuilt Then
                    _isBuilt = True
                    _build?.Invoke(_ctx)
                End If

                _rebuild?.Invoke(_ctx)
            Finally
                ' Reset in Finally so an exception still propagates without blocking later
                ' rebuilds.
                _isRebuilding = False
            End Try
        End Sub

        Private Sub Owner_FormClosed(sender As Object, e As FormClosedEventArgs)
            Dispose()
        End Sub

        Private Sub ThrowIfDisposed()
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationHost))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Exit Sub
            _disposed = True

            ' Unhooked so the form no longer calls back into this host.
            Try : RemoveHandler _owner.FormClosed, AddressOf Owner_FormClosed : Catch : End Try

            ' The services built on the root host are disposed before the root host itself. Each
            ' step is isolated so one failure does not skip the next.
            Try : _dravolio.Dispose() : Catch : End Try
            Try : _rootHost.Dispose() : Catch : End Try
        End Sub

    End Class

    ''' <summary>
    ''' Contexte passé aux callbacks build/rebuild.
    ''' Il donne un accès propre aux surfaces principales sans dupliquer l'état.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationBuildContext
        ''' <summary>
        ''' Holds no state of its own. Every property reads through the host at call time, so DRAVOLIO,
        ''' RootHost and the properties built on RootHost throw once the host is disposed.
        ''' </summary>
        Private ReadOnly _app As DRAVOLIOApplicationHost

        Friend Sub New(app As DRAVOLIOApplicationHost)
            _app = app
        End Sub

        Public ReadOnly Property App As DRAVOLIOApplicationHost
            Get
                Return _app
            End Get
        End Property

        Public ReadOnly Property DRAVOLIO As DRAVOLIOContext
            Get
                Return _app.DRAVOLIO
            End Get
        End Property

        Public ReadOnly Property RootHost As DRAVOLIOSkiaRootHost
            Get
                Return _app.RootHost
            End Get
        End Property

        Public ReadOnly Property ThemeHost As JalriRex.Theming.ThemeHost
            Get
                Return _app.RootHost.ThemeHost
            End Get
        End Property

        Public ReadOnly Property Controls As JalriRex.Controls.ControlsLayer
            Get
                Return _app.RootHost.ControlsLayer
            End Get
        End Property

        Public ReadOnly Property Dpi As Single
            Get
                Return _app.RootHost.GetDpi()
            End Get
        End Property

        Public ReadOnly Property SurfaceSizePx As SKSizeI
            Get
                Return _app.RootHost.SurfaceSizePx
            End Get
        End Property

        Public ReadOnly Property ViewportPx As SKRect
            Get
                Return _app.RootHost.GetSurfaceViewportPx(0.0F)
            End Get
        End Property
    End Class
End Namespace
