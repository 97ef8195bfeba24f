' Builds and exposes the per-window service facades: dialogs, context menus, file explorer, file
' picker, toasts and tooltips. All of them are tied to one DRAVOLIOSkiaRootHost. The constructor
' creates every facade at once, so the public properties only return stored instances and are
' never Nothing. The file explorer and file picker facades wrap service objects that stay
' reachable through Friend compatibility properties, so both paths share one underlying service.
' Dispose tears down only the context-menu and toast facades.
Imports JalriRex.Components.DropDownMenu
Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.FloatRuntime
Imports JalriRex.Host
Imports JalriRex.Services

Namespace JalriRex.Application
    Public NotInheritable Class DRAVOLIOApplicationWindowServices
        Implements IDisposable

        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        Private ReadOnly _dialogs As DRAVOLIOApplicationWindowDialogs
        Private ReadOnly _contextMenus As DRAVOLIOApplicationWindowContextMenus
        Private ReadOnly _fileExplorerService As DRAVOLIOFileExplorerService
        Private ReadOnly _filePickerService As DRAVOLIOFilePickerService
        Private ReadOnly _fileExplorer As DRAVOLIOApplicationWindowFileExplorer
        Private ReadOnly _filePicker As DRAVOLIOApplicationWindowFilePicker
        Private ReadOnly _toasts As DRAVOLIOApplicationWindowToasts
        Private ReadOnly _tooltips As DRAVOLIOApplicationWindowTooltips
        Private _disposed As Boolean

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
            ' Construction order matters only for the file services. Each raw service must exist
            ' before the facade that wraps it is created.
            _dialogs = New DRAVOLIOApplicationWindowDialogs(_rootHost)
            _contextMenus = New DRAVOLIOApplicationWindowContextMenus(_rootHost)
            _fileExplorerService = New DRAVOLIOFileExplorerService(_rootHost)
            _filePickerService = New DRAVOLIOFilePickerService(_rootHost)
            _fileExplorer = New DRAVOLIOApplicationWindowFileExplorer(_fileExplorerService)
            _filePicker = New DRAVOLIOApplicationWindowFilePicker(_filePickerService)
            ' The toast float service is created inline, so it is reachable only through the toast
            ' facade.
            _toasts = New DRAVOLIOApplicationWindowToasts(New DRAVOLIOToastFloatService(_rootHost))
            ' Tooltips wrap the root host's existing tooltip core instead of a new instance, so
            ' tooltip state is shared with the root host.
            _tooltips = New DRAVOLIOApplicationWindowTooltips(_rootHost.TooltipsCore)
        End Sub

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Public ReadOnly Property Dialogs As DRAVOLIOApplicationWindowDialogs
            Get
                Return _dialogs
            End Get
        End Property

        Public ReadOnly Property ContextMenus As DRAVOLIOApplicationWindowContextMenus
            Get
                Return _contextMenus
            End Get
        End Property

        Public ReadOnly Property FileExplorer As DRAVOLIOApplicationWindowFileExplorer
            Get
                Return _fileExplorer
            End Get
        End Property

        Public ReadOnly Property FilePicker As DRAVOLIOApplicationWindowFilePicker
            Get
                Return _filePicker
            End Get
        End Property

        Public ReadOnly Property Toasts As DRAVOLIOApplicationWindowToasts
            Get
                Return _toasts
            End Get
        End Property

        Public ReadOnly Property Tooltips As DRAVOLIOApplicationWindowTooltips
            Get
                Return _tooltips
            End Get
        End Property

        <Obsolete("AdvancedFileExplorer is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Services.FileExplorer for new SDK code.")>
        Friend ReadOnly Property AdvancedFileExplorer As DRAVOLIOFileExplorerService
            Get
                ' Returns the same service instance that the FileExplorer facade wraps, so calls
                ' through either path act on the same state.
                Return _fileExplorerService
            End Get
        End Property

        <Obsolete("AdvancedFilePicker is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Services.FilePicker for new SDK code.")>
        Friend ReadOnly Property AdvancedFilePicker As DRAVOLIOFilePickerService
            Get
                Return _filePickerService
            End Get
        End Property

        <Obsolete("AdvancedFloatRuntime is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Services/Shell typed facades for new SDK code.")>
        Friend ReadOnly Property AdvancedFloatRuntime As DRAVOLIOFloatRuntime
            Get
                ' Read live from the root host on each access rather than cached in this class.
                Return _rootHost.FloatRuntimeCore
            End Get
        End Property

        ''' <summary>
        ''' Repeated calls are no-ops. Each disposal sits in its own Try block, so a failure
        ''' disposing the context menus still lets the toasts be disposed. Exceptions go to
        ''' DRAVOLIOExceptionSilencer.Swallow instead of reaching the caller.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            Try
                If _contextMenus IsNot Nothing Then _contextMenus.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
            Try
                If _toasts IsNot Nothing Then _toasts.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex)
            End Try
        End Sub
    End Class
End Namespace
