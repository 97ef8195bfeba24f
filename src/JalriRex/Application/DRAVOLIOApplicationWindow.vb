' Assembles one application window from a DRAVOLIOSkiaRootHost bound to a WinForms owner form.
' Typed facades are built over that host or over its controls layer and input parts, plus a chrome
' facade built directly over the form. The window subscribes to the form's FormClosed and Disposed
' events and disposes itself when either fires. Disposal tears down chrome, rendering, services
' and root host in that order, then raises Disposed. After disposal some members throw
' ObjectDisposedException, some quietly do nothing, and the facade getters still hand out their
' stored facades.
Imports System.Windows.Forms
Imports JalriRex.Composition
Imports JalriRex.Host
Imports SkiaSharp

Namespace JalriRex.Application

    ''' <summary>
    ''' Public SDK facade over <see cref="DRAVOLIOSkiaRootHost"/>.
    ''' Grouped capabilities expose typed facades for services, shell, controls,
    ''' rendering, theme bridge, input, and layout operations.
    ''' The raw root host is retained as an internal advanced compatibility hook.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindow
        Implements IDisposable

        ''' <summary>
        ''' The single root host that every facade except chrome wraps. It is created in the
        ''' constructor and disposed last.
        ''' </summary>
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        Private ReadOnly _services As DRAVOLIOApplicationWindowServices
        Private ReadOnly _shell As DRAVOLIOApplicationWindowShell
        Private ReadOnly _geometry As DRAVOLIOApplicationWindowGeometry
        Private ReadOnly _rendering As DRAVOLIOApplicationWindowRendering
        Private ReadOnly _controls As DRAVOLIOApplicationWindowControls
        Private ReadOnly _input As DRAVOLIOApplicationWindowInput
        Private ReadOnly _theme As DRAVOLIOApplicationWindowTheme
        Private ReadOnly _chrome As DRAVOLIOApplicationWindowChrome
        ''' <summary>
        ''' Set at the start of Dispose, before any teardown, so a second Dispose call (for example
        ''' Disposed firing after FormClosed) returns immediately.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Raised once, at the end of the first Dispose, after all parts have been torn down.
        ''' </summary>
        Public Event Disposed As EventHandler

        ''' <summary>
        ''' Builds the root host first, because every facade except chrome takes the host or one of
        ''' its parts.
        ''' </summary>
        Friend Sub New(owner As Form,
                       dockStyle As DockStyle,
                       autoHookPointerInput As Boolean,
                       rebuildCallback As Action)
            If owner Is Nothing Then
                Throw New ArgumentNullException(NameOf(owner))
            End If

            _rootHost = New DRAVOLIOSkiaRootHost(owner, dockStyle, autoHookPointerInput, rebuildCallback)
            _services = New DRAVOLIOApplicationWindowServices(_rootHost)
            _shell = New DRAVOLIOApplicationWindowShell(_rootHost)
            _geometry = New DRAVOLIOApplicationWindowGeometry(_rootHost)
            _rendering = New DRAVOLIOApplicationWindowRendering(_rootHost)
            ' Controls and Input are bound to sub-objects of the host rather than to the host
            ' itself.
            _controls = New DRAVOLIOApplicationWindowControls(_rootHost.ControlsLayerCore)
            _input = New DRAVOLIOApplicationWindowInput(_rootHost.InputCore)
            _theme = New DRAVOLIOApplicationWindowTheme(_rootHost)
            _chrome = New DRAVOLIOApplicationWindowChrome(owner)

            ' The form's event lists now reference this window. Dispose removes these handlers so
            ' that the form stops calling back into a disposed window.
            AddHandler owner.FormClosed, AddressOf OwnerForm_FormClosed
            AddHandler owner.Disposed, AddressOf OwnerForm_Disposed
        End Sub

        ''' <summary>
        ''' Obsolete with False yields a compiler warning, not an error, for code that uses this
        ''' property.
        ''' </summary>
        <Obsolete("AdvancedRootHost is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow typed facades (Services/Shell/Controls/Rendering/Theme/Input/Geometry) for new SDK code.", False)>
        Friend ReadOnly Property AdvancedRootHost As DRAVOLIOSkiaRootHost
            Get
                Return _rootHost
            End Get
        End Property

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Public ReadOnly Property OwnerForm As Form
            Get
                ThrowIfDisposed()
                Return _rootHost.OwnerForm
            End Get
        End Property

        ''' <summary>
        ''' Unlike OwnerForm, Chrome, Layout, Page and Screen, this getter and the ones below up to
        ''' Theme do not check for disposal. They keep returning the same facade after Dispose.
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

        Public ReadOnly Property Rendering As DRAVOLIOApplicationWindowRendering
            Get
                Return _rendering
            End Get
        End Property

        Public ReadOnly Property Controls As DRAVOLIOApplicationWindowControls
            Get
                Return _controls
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

        Public ReadOnly Property Chrome As DRAVOLIOApplicationWindowChrome
            Get
                ThrowIfDisposed()
                Return _chrome
            End Get
        End Property

        Public ReadOnly Property Layout As DRAVOLIOHostLayoutFacade
            Get
                ThrowIfDisposed()
                Return _rootHost.Layout
            End Get
        End Property

        Public ReadOnly Property Page As DRAVOLIOHostPageFacade
            Get
                ThrowIfDisposed()
                Return _rootHost.Page
            End Get
        End Property

        Public ReadOnly Property Screen As DRAVOLIOHostScreenFacade
            Get
                ThrowIfDisposed()
                Return _rootHost.Screen
            End Get
        End Property

        ''' <summary>
        ''' Delegates to the geometry facade, which falls back to the live viewport size when the
        ''' host has not yet reported a size.
        ''' </summary>
        Public ReadOnly Property SurfaceSizePx As SKSizeI
            Get
                ThrowIfDisposed()
                Return _geometry.SurfaceSizePx
            End Get
        End Property

        Public ReadOnly Property Dpi As Single
            Get
                ThrowIfDisposed()
                Return _geometry.Dpi
            End Get
        End Property

        ''' <summary>
        ''' Does nothing after disposal rather than throwing.
        ''' </summary>
        Public Sub Setup()
            If _disposed Then Return
            _rootHost.Setup()
        End Sub

        ''' <summary>
        ''' Throws after disposal, unlike RebuildContent and ClearContent, which return False.
        ''' </summary>
        Public Function SetContent(layout As Composition.IMASLayoutNode) As Boolean
            ThrowIfDisposed()
            Return _rootHost.Composition.SetLayout(layout)
        End Function

        Public Function SetContentFactory(factory As Func(Of Composition.IMASLayoutNode),
                                          Optional applyImmediately As Boolean = True) As Boolean
            ThrowIfDisposed()
            Return _rootHost.Composition.SetLayoutFactory(factory, applyImmediately)
        End Function

        ''' <summary>
        ''' Returns False after disposal; otherwise returns the composition's own result.
        ''' </summary>
        Public Function RebuildContent() As Boolean
            If _disposed Then Return False
            Return _rootHost.Composition.RebuildCurrent()
        End Function

        Public Function ClearContent() As Boolean
            If _disposed Then Return False
            Return _rootHost.Composition.Clear()
        End Function

        ''' <summary>
        ''' Refresh only requests an invalidation, while RefreshNow asks the host to invalidate
        ''' immediately. Both do nothing after disposal.
        ''' </summary>
        Public Sub Refresh()
            If _disposed Then Return
            _rootHost.RequestInvalidate()
        End Sub

        Public Sub RefreshNow()
            If _disposed Then Return
            _rootHost.InvalidateNow()
        End Sub

        ''' <summary>
        ''' Closing the form ends this window's life as well.
        ''' </summary>
        Private Sub OwnerForm_FormClosed(sender As Object, e As FormClosedEventArgs)
            Dispose()
        End Sub

        Private Sub OwnerForm_Disposed(sender As Object, e As EventArgs)
            Dispose()
        End Sub

        Private Sub ThrowIfDisposed()
            If _disposed Then
                Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationWindow))
            End If
        End Sub

        ''' <summary>
        ''' Idempotent. Each teardown step has its own Try, so a failure in one step is swallowed
        ''' and the remaining steps still run.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                ' Handlers are removed from the form the host reports as its owner.
                If _rootHost IsNot Nothing AndAlso _rootHost.OwnerForm IsNot Nothing Then
                    RemoveHandler _rootHost.OwnerForm.FormClosed, AddressOf OwnerForm_FormClosed
                    RemoveHandler _rootHost.OwnerForm.Disposed, AddressOf OwnerForm_Disposed
                End If
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                If _chrome IsNot Nothing Then
                    _chrome.Dispose()
                End If
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                If _rendering IsNot Nothing Then
                    _rendering.Dispose()
                End If
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose))
            End Try

            Try
                If _services IsNot Nothing Then
                    _services.Dispose()
                End If
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose))
            End Try

            ' The root host is disposed after the facades that wrap it.
            Try
                If _rootHost IsNot Nothing Then
                    _rootHost.Dispose()
                End If
            Catch ex As Exception
                JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, NameOf(Dispose))
            End Try

            ' Raised after every step, so handlers see IsDisposed as True.
            RaiseEvent Disposed(Me, EventArgs.Empty)
        End Sub

    End Class

End Namespace
