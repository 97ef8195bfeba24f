' Wraps one Skia root host created for a Windows Forms form and exposes it through typed facade
' objects, all built once in the constructor. Most facades receive the root host. Pages and
' settings receive the window itself, input receives the host's input core, and presentation and
' chrome receive the owner form. Content, refresh and surface-material calls forward to the root
' host after a disposed check. The window disposes itself when the owner form closes or is
' disposed, tearing down the facades before the root host and then raising Disposed.
Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.Host
Imports SkiaSharp

Namespace ZenleNor.Application
    ''' <summary>
    ''' Public application window facade that groups the SDK-facing surfaces exposed by
    ''' <see cref="Host.DRAVOLIOSkiaRootHost"/> without changing the existing host contract.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindow
        Implements IDisposable

        ''' <summary>
        ''' Created first in the constructor because most facades take it as their argument; Dispose
        ''' releases it last, after every facade that was built on it.
        ''' </summary>
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        Private ReadOnly _services As DRAVOLIOApplicationWindowServices
        Private ReadOnly _shell As DRAVOLIOApplicationWindowShell
        Private ReadOnly _geometry As DRAVOLIOApplicationWindowGeometry
        Private ReadOnly _rendering As DRAVOLIOApplicationWindowRendering
        Private ReadOnly _controls As DRAVOLIOApplicationWindowControls
        Private ReadOnly _pages As DRAVOLIOApplicationPageHost
        Private ReadOnly _input As DRAVOLIOApplicationWindowInput
        Private ReadOnly _theme As DRAVOLIOApplicationWindowTheme
        Private ReadOnly _sizing As DRAVOLIOApplicationWindowSizing
        Private ReadOnly _settings As DRAVOLIOApplicationWindowSettings
        Private ReadOnly _presentation As DRAVOLIOApplicationWindowPresentation
        Private ReadOnly _chrome As DRAVOLIOApplicationWindowChrome

        ''' <summary>
        ''' Set at the very start of Dispose, before any teardown, so a second Dispose call returns
        ''' immediately. This happens when both the owner form's FormClosed and Disposed events
        ''' fire.
        ''' </summary>
        Private _disposed As Boolean

        Public Event Disposed As EventHandler

        ''' <summary>
        ''' Construction order matters: _pages is built before input, theme, sizing and settings,
        ''' and _settings after sizing. Because they receive Me, they observe any field assigned
        ''' after them as Nothing during their own constructors.
        ''' </summary>
        Friend Sub New(owner As System.Windows.Forms.Form, dockStyle As System.Windows.Forms.DockStyle, autoHookPointerInput As Boolean, rebuildCallback As System.Action)
            ' The owner is rejected up front because the root host, presentation and chrome
            ' facades all bind to it.
            If owner Is Nothing Then
                Throw New ArgumentNullException(NameOf(owner))
            End If

            _rootHost = New DRAVOLIOSkiaRootHost(owner, dockStyle, autoHookPointerInput, rebuildCallback)
            _services = New DRAVOLIOApplicationWindowServices(_rootHost)
            _shell = New DRAVOLIOApplicationWindowShell(_rootHost)
            _geometry = New DRAVOLIOApplicationWindowGeometry(_rootHost)
            _rendering = New DRAVOLIOApplicationWindowRendering(_rootHost)
            _controls = New DRAVOLIOApplicationWindowControls(_rootHost)
            _pages = New DRAVOLIOApplicationPageHost(Me)
            _input = New DRAVOLIOApplicationWindowInput(_rootHost.InputCore)
            _theme = New DRAVOLIOApplicationWindowTheme(_rootHost)
            _sizing = New DRAVOLIOApplicationWindowSizing(_rootHost)
            _settings = New DRAVOLIOApplicationWindowSettings(Me)
            _presentation = New DRAVOLIOApplicationWindowPresentation(owner, _rootHost)
            _chrome = New DRAVOLIOApplicationWindowChrome(owner)

            ' Ties the window's lifetime to the form: either closing or disposing the form calls
            ' Dispose. Both can fire for one form, and the _disposed guard absorbs the second
            ' call.
            AddHandler owner.FormClosed, AddressOf OwnerForm_FormClosed
            AddHandler owner.Disposed, AddressOf OwnerForm_Disposed
        End Sub

        ''' <summary>
        ''' Internal advanced compatibility hook.
        ''' Not intended as a normal application-facing API.
        ''' Prefer the SDK facade surfaces exposed by <see cref="DRAVOLIOApplicationWindow"/>.
        ''' </summary>
        <Obsolete("AdvancedRootHost is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow typed facades (Services/Shell/Controls/Theme/Input/Geometry) for new SDK code.", True)>
        Friend ReadOnly Property AdvancedRootHost As DRAVOLIOSkiaRootHost
            Get
                Return _rootHost
            End Get
        End Property

        ''' <summary>
        ''' Never throws, so callers can still query it after teardown.
        ''' </summary>
        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Friend ReadOnly Property OwnerForm As System.Windows.Forms.Form
            Get
                ThrowIfDisposed()
                Return _rootHost.OwnerForm
            End Get
        End Property

        ''' <summary>
        ''' Services, Shell, Geometry, Rendering, Controls, Input, Theme, Sizing and Settings return
        ''' their field even after disposal. Pages, Chrome, Presentation, SurfaceMaterial and the
        ''' host-facade properties throw ObjectDisposedException instead.
        ''' </summary>
        Public ReadOnly Property Services As DRAVOLIOApplicationWindowServices
            Get
                Return _services
            End Get
        End Property

        Public ReadOnly Property Shell As DRAVOLIOApplicationWindowShell
            Get
                Return _shell
            End Get
        End Property

        Public ReadOnly Property Geometry As DRAVOLIOApplicationWindowGeometry
            Get
                Return _geometry
            End Get
        End Property

        Friend ReadOnly Property Rendering As DRAVOLIOApplicationWindowRendering
            Get
                Return _rendering
            End Get
        End Property

        Public ReadOnly Property Controls As DRAVOLIOApplicationWindowControls
            Get
                Return _controls
            End Get
        End Property

        Public ReadOnly Property Pages As DRAVOLIOApplicationPageHost
            Get
                ThrowIfDisposed()
                Return _pages
            End Get
        End Property

        Public ReadOnly Property Input As DRAVOLIOApplicationWindowInput
            Get
                Return _input
            End Get
        End Property

        Public ReadOnly Property Theme As DRAVOLIOApplicationWindowTheme
            Get
                Return _theme
            End Get
        End Property

        Public ReadOnly Property Sizing As DRAVOLIOApplicationWindowSizing
            Get
                Return _sizing
            End Get
        End Property

        Friend ReadOnly Property Settings As DRAVOLIOApplicationWindowSettings
            Get
                Return _settings
            End Get
        End Property

        Public ReadOnly Property Chrome As DRAVOLIOApplicationWindowChrome
            Get
                ThrowIfDisposed()
                Return _chrome
            End Get
        End Property

        ''' <summary>Selected theme surface material for application background, standard icon cards, and top chrome.</summary>
        Public Property SurfaceMaterial As String
            Get
                ' The material key is stored on the root host, not on this window. Both the getter
                ' and the setter throw once the window is disposed.
                ThrowIfDisposed()
                Return _rootHost.ApplicationSurfaceMaterialKeyCore
            End Get
            Set(value As String)
                ThrowIfDisposed()
                _rootHost.ApplicationSurfaceMaterialKeyCore = value
            End Set
        End Property

        ''' <summary>Fluent setup helper for application surface material.</summary>
        Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOApplicationWindow
            ' Goes through the property so the disposed check applies, and returns Me so setup can
            ' be chained, as in window.WithSurfaceMaterial(key).Setup().
            SurfaceMaterial = materialKey
            Return Me
        End Function

        Public ReadOnly Property Presentation As DRAVOLIOApplicationWindowPresentation
            Get
                ThrowIfDisposed()
                Return _presentation
            End Get
        End Property

        Friend ReadOnly Property Layout As DRAVOLIOHostLayoutFacade
            Get
                ThrowIfDisposed()
                Return _rootHost.Layout
            End Get
        End Property

        Friend ReadOnly Property Page As DRAVOLIOHostPageFacade
            Get
                ThrowIfDisposed()
                Return _rootHost.Page
            End Get
        End Property

        Friend ReadOnly Property Screen As DRAVOLIOHostScreenFacade
            Get
                ThrowIfDisposed()
                Return _rootHost.Screen
            End Get
        End Property

        Public ReadOnly Property SurfaceSizePx As SkiaSharp.SKSizeI
            Get
                ThrowIfDisposed()
                ' Shortcut to the geometry facade. Unlike reading Geometry directly, it throws
                ' after disposal.
                Return _geometry.SurfaceSizePx
            End Get
        End Property

        Public ReadOnly Property Dpi As Single
            Get
                ThrowIfDisposed()
                Return _geometry.Dpi
            End Get
        End Property

        ''' Commits and activates the configured application surface.
        ''' OwnerForm / Dock / WithOwner / WithDock must be configured before Setup().
        ''' After Setup(), the application surface host is owned by DRAVOLIO and should not be hosted inside arbitrary UserControls.
        Public Sub Setup()
            ' After disposal, Setup is silently ignored instead of throwing, the same as Refresh
            ' and RefreshNow.
            If Not _disposed Then
                _rootHost.Setup()
            End If
        End Sub

        Friend Function SetContent(layout As IMASLayoutNode) As Boolean
            ThrowIfDisposed()
            ' Replaces the composed content with a single layout tree. The result is whatever the
            ' composition's SetLayout reports.
            Return _rootHost.Composition.SetLayout(layout)
        End Function

        Friend Function SetContentFactory(factory As System.Func(Of IMASLayoutNode), Optional applyImmediately As Boolean = True) As Boolean
            ThrowIfDisposed()
            ' The factory and applyImmediately (True by default) are passed unchanged to the
            ' composition, which decides when the factory is invoked.
            Return _rootHost.Composition.SetLayoutFactory(factory, applyImmediately)
        End Function

        Friend Function RebuildContent() As Boolean
            ' Rebuild and Clear return False after disposal rather than throwing, unlike
            ' SetContent and SetContentFactory.
            If _disposed Then
                Return False
            End If

            Return _rootHost.Composition.RebuildCurrent()
        End Function

        Friend Function ClearContent() As Boolean
            If _disposed Then
                Return False
            End If

            Return _rootHost.Composition.Clear()
        End Function

        Public Sub Refresh()
            If Not _disposed Then
                ' Refresh goes through the host's RequestInvalidate, while RefreshNow calls
                ' InvalidateNow. Both do nothing once the window is disposed.
                _rootHost.RequestInvalidate()
            End If
        End Sub

        Public Sub RefreshNow()
            If Not _disposed Then
                _rootHost.InvalidateNow()
            End If
        End Sub

        Private Sub OwnerForm_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs)
            ' Both form handlers only call Dispose. Whichever event fires first performs the
            ' teardown, and the second returns at the _disposed check.
            Dispose()
        End Sub

        Private Sub OwnerForm_Disposed(sender As Object, e As System.EventArgs)
            Dispose()
        End Sub

        ''' <summary>
        ''' Shared guard used by the getters and content methods that must fail loudly after
        ''' teardown.
        ''' </summary>
        Private Sub ThrowIfDisposed()
            If _disposed Then
                Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationWindow))
            End If
        End Sub

        ''' <summary>
        ''' Teardown order: unhook the form events, then dispose pages, presentation, chrome,
        ''' rendering, services, settings and finally the root host, then raise Disposed. Each step
        ''' has its own Try, so a failure is handed to SwallowBoundary as diagnostic-only and the
        ''' remaining steps still run. Geometry, shell, controls, input, theme and sizing are not
        ''' disposed here.
        ''' </summary>
        Public Sub Dispose() Implements System.IDisposable.Dispose
            If _disposed Then
                Exit Sub
            End If

            _disposed = True

            Try
                ' The null checks let teardown continue when the host reports no owner form.
                If _rootHost IsNot Nothing AndAlso _rootHost.OwnerForm IsNot Nothing Then
                    RemoveHandler _rootHost.OwnerForm.FormClosed, AddressOf OwnerForm_FormClosed
                    RemoveHandler _rootHost.OwnerForm.Disposed, AddressOf OwnerForm_Disposed
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            Try
                If _pages IsNot Nothing Then
                    _pages.Dispose()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            Try
                If _presentation IsNot Nothing Then
                    _presentation.Dispose()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            Try
                If _chrome IsNot Nothing Then
                    _chrome.Dispose()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            Try
                If _rendering IsNot Nothing Then
                    _rendering.Dispose()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            Try
                If _services IsNot Nothing Then
                    _services.Dispose()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            Try
                If _settings IsNot Nothing Then
                    _settings.Dispose()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            Try
                If _rootHost IsNot Nothing Then
                    _rootHost.Dispose()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            ' Raised only on the first Dispose call, after every teardown step has run, including
            ' steps that failed.
            RaiseEvent Disposed(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
