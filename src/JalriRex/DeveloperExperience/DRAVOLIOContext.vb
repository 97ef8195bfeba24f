Option Explicit On
Option Strict On
Option Infer Off

Imports System
Imports JalriRex.Host
Imports SkiaSharp

Namespace JalriRex.DeveloperExperience

    ''' <summary>
    ''' Groups the services. Each one is created with the same root host.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOContext
        Implements IDisposable

        ''' <summary>
        ''' The one host reference handed to all nine services and used directly for size, DPI and
        ''' invalidation; the context does not dispose it, so whoever supplied it keeps ownership.
        ''' </summary>
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        Private ReadOnly _theme As JalriRexService
        Private ReadOnly _window As DRAVOLIOWindowService
        Private ReadOnly _diagnostics As DRAVOLIODiagnostics
        Private ReadOnly _controls As DRAVOLIOControls
        Private ReadOnly _fileExplorer As DRAVOLIOFileExplorerService
        Private ReadOnly _filePicker As DRAVOLIOFilePickerService
        Private ReadOnly _toasts As DRAVOLIOToasts
        Private ReadOnly _tooltips As DRAVOLIOTooltips
        Private ReadOnly _dialogs As DRAVOLIODialogs

        ''' <summary>
        ''' Only code in the same assembly can build a context; callers reach the services through
        ''' the properties below.
        ''' </summary>
        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            ' A root host of Nothing throws before any service is created.
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
            ' The services are constructed in this fixed order, theme first and dialogs last, so
            ' any work their constructors do against the host happens in this sequence.
            _theme = New JalriRexService(_rootHost)
            _window = New DRAVOLIOWindowService(_rootHost)
            _diagnostics = New DRAVOLIODiagnostics(_rootHost)
            _controls = New DRAVOLIOControls(_rootHost)
            _fileExplorer = New DRAVOLIOFileExplorerService(_rootHost)
            _filePicker = New DRAVOLIOFilePickerService(_rootHost)
            _toasts = New DRAVOLIOToasts(_rootHost)
            _tooltips = New DRAVOLIOTooltips(_rootHost)
            _dialogs = New DRAVOLIODialogs(_rootHost)
        End Sub

        ''' <summary>
        ''' The backing fields are ReadOnly and set once in the constructor, so this and every other
        ''' service property returns the same instance for the whole life of the context.
        ''' </summary>
        Public ReadOnly Property Theme As JalriRexService
            Get
                Return _theme
            End Get
        End Property

        Public ReadOnly Property Window As DRAVOLIOWindowService
            Get
                Return _window
            End Get
        End Property

        Public ReadOnly Property Diagnostics As DRAVOLIODiagnostics
            Get
                Return _diagnostics
            End Get
        End Property

        Public ReadOnly Property Controls As DRAVOLIOControls
            Get
                Return _controls
            End Get
        End Property

        Public ReadOnly Property FileExplorer As DRAVOLIOFileExplorerService
            Get
                Return _fileExplorer
            End Get
        End Property

        Public ReadOnly Property FilePicker As DRAVOLIOFilePickerService
            Get
                Return _filePicker
            End Get
        End Property

        Public ReadOnly Property Toasts As DRAVOLIOToasts
            Get
                Return _toasts
            End Get
        End Property

        Public ReadOnly Property Tooltips As DRAVOLIOTooltips
            Get
                Return _tooltips
            End Get
        End Property

        Public ReadOnly Property Dialogs As DRAVOLIODialogs
            Get
                Return _dialogs
            End Get
        End Property

        ''' <summary>
        ''' Read from the root host on every access, never cached.
        ''' </summary>
        Public ReadOnly Property SurfaceSizePx As SKSizeI
            Get
                ' A resize of the host's surface shows up on the next read with no notification
                ' from the context.
                Return _rootHost.SurfaceSizePx
            End Get
        End Property

        Public ReadOnly Property Dpi As Single
            Get
                ' Like SurfaceSizePx, this calls into the host on every read, so two reads can
                ' differ if the host's DPI changes between them.
                Return _rootHost.GetDpi()
            End Get
        End Property

        ''' <summary>
        ''' Forwards to the root host without checking for disposal.
        ''' </summary>
        Public Sub RequestInvalidate()
            _rootHost.RequestInvalidate()
        End Sub

        Public Sub InvalidateNow()
            ' Also forwards directly, to a separate host method from RequestInvalidate, and
            ' likewise has no disposal check here.
            _rootHost.InvalidateNow()
        End Sub

        ''' <summary>
        ''' Disposes only the tooltip and window services, each call isolated from the other. The
        ''' root host is not disposed here.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' The bare Catch discards any exception, so Dispose never throws to its caller. No
            ' disposed flag is kept, so a second Dispose call reaches both services again.
            ' Tooltips are released before the window service.
            Try : _tooltips?.Dispose() : Catch : End Try
            Try : _window?.Dispose() : Catch : End Try
        End Sub
    End Class
End Namespace
