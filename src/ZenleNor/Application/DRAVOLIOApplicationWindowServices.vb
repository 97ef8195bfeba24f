Imports ZenleNor.Host
Imports ZenleNor.Controls

Namespace ZenleNor.Application

    ''' <summary>
    ''' Ordinary-window typed services facade.
    ''' Explorer/Picker/Float integration remains behind internal root-host-backed infrastructure services.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowServices
        Implements IDisposable

        ''' <summary>
        ''' The root host is shared by every facade built below and is never disposed by this class.
        ''' </summary>
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        Private ReadOnly _dialogs As DRAVOLIOApplicationWindowDialogs
        Private ReadOnly _contextMenus As DRAVOLIOApplicationWindowContextMenus
        Private ReadOnly _fileExplorerService As DRAVOLIOFileExplorerService
        Private ReadOnly _filePickerService As DRAVOLIOFilePickerService
        Private ReadOnly _fileExplorer As DRAVOLIOApplicationWindowFileExplorer
        Private ReadOnly _filePicker As DRAVOLIOApplicationWindowFilePicker
        Private ReadOnly _toasts As DRAVOLIOApplicationWindowToasts
        Private ReadOnly _tooltips As DRAVOLIOApplicationWindowTooltips
        Private ReadOnly _progress As DRAVOLIOApplicationWindowProgress
        ''' <summary>
        ''' Only what is registered here is disposed by Dispose. Dialogs, file services, tooltips
        ''' and progress are not registered, so Dispose leaves them alone.
        ''' </summary>
        Private ReadOnly _ownedDisposables As New List(Of IDisposable)()
        Private _disposed As Boolean

        ''' <summary>
        ''' Throws on a null host before any facade is built, so no partial set of services is
        ''' created.
        ''' </summary>
        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))

            _rootHost = rootHost
            _dialogs = New DRAVOLIOApplicationWindowDialogs(_rootHost)
            _contextMenus = New DRAVOLIOApplicationWindowContextMenus(_rootHost)
            _fileExplorerService = New DRAVOLIOFileExplorerService(_rootHost)
            _filePickerService = New DRAVOLIOFilePickerService(_rootHost)
            _fileExplorer = New DRAVOLIOApplicationWindowFileExplorer(_fileExplorerService)
            _filePicker = New DRAVOLIOApplicationWindowFilePicker(_filePickerService)
            ' This toast float service is held only by the toast facade, so disposing that facade
            ' is the only release path here.
            _toasts = New DRAVOLIOApplicationWindowToasts(New DRAVOLIOToastFloatService(_rootHost))
            _tooltips = New DRAVOLIOApplicationWindowTooltips(_rootHost.TooltipsCore)
            _progress = New DRAVOLIOApplicationWindowProgress(_rootHost)

            ' Registration order sets disposal order: Dispose walks the list backwards, so toasts
            ' are disposed before context menus.
            RegisterOwnedDisposable(_contextMenus)
            RegisterOwnedDisposable(_toasts)
        End Sub

#Region "Public Properties"

        ''' <summary>True after this window service facade has been disposed.</summary>
        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        ''' <summary>Typed dialog shell facade for ordinary Services code.</summary>
        Public ReadOnly Property Dialogs As DRAVOLIOApplicationWindowDialogs
            Get
                Return _dialogs
            End Get
        End Property

        ''' <summary>Typed context menu facade for ordinary Services code.</summary>
        Public ReadOnly Property ContextMenus As DRAVOLIOApplicationWindowContextMenus
            Get
                Return _contextMenus
            End Get
        End Property

        ''' <summary>Typed File Explorer service facade for ordinary Services code.</summary>
        Public ReadOnly Property FileExplorer As DRAVOLIOApplicationWindowFileExplorer
            Get
                Return _fileExplorer
            End Get
        End Property

        ''' <summary>Typed File Picker service facade for ordinary Services code.</summary>
        Public ReadOnly Property FilePicker As DRAVOLIOApplicationWindowFilePicker
            Get
                Return _filePicker
            End Get
        End Property

        ''' <summary>Typed toast service facade for ordinary Services code.</summary>
        Public ReadOnly Property Toasts As DRAVOLIOApplicationWindowToasts
            Get
                Return _toasts
            End Get
        End Property

        ''' <summary>Typed tooltip service facade for ordinary Services code.</summary>
        Public ReadOnly Property Tooltips As DRAVOLIOApplicationWindowTooltips
            Get
                Return _tooltips
            End Get
        End Property

        ''' <summary>
        ''' Title-bar busy/progress service facade.
        ''' Use the action-specific methods on this object instead of direct property stuffing.
        ''' </summary>
        Public ReadOnly Property Progress As DRAVOLIOApplicationWindowProgress
            Get
                Return _progress
            End Get
        End Property

#End Region

#Region "Internal Advanced Compatibility Hooks"

        ''' <summary>
        ''' Hidden advanced compatibility hook for framework-owned/internal code.
        ''' Prefer FileExplorer for new ordinary SDK code.
        ''' </summary>
        <Obsolete("AdvancedFileExplorer is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Services.FileExplorer for new SDK code.", True)>
        Friend ReadOnly Property AdvancedFileExplorer As DRAVOLIOFileExplorerService
            Get
                Return _fileExplorerService
            End Get
        End Property

        ''' <summary>
        ''' Hidden advanced compatibility hook for framework-owned/internal code.
        ''' Prefer FilePicker for new ordinary SDK code.
        ''' </summary>
        <Obsolete("AdvancedFilePicker is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Services.FilePicker for new SDK code.", True)>
        Friend ReadOnly Property AdvancedFilePicker As DRAVOLIOFilePickerService
            Get
                Return _filePickerService
            End Get
        End Property

        ''' <summary>
        ''' Internal advanced float infrastructure hook for framework-owned host bridge code.
        ''' New ordinary SDK code should not keep accepted runtime instances.
        ''' </summary>
        <Obsolete("AdvancedFloatRuntime is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Services/Shell typed facades for new SDK code.", True)>
        Friend ReadOnly Property AdvancedFloatRuntime As FloatRuntime.DRAVOLIOFloatRuntime
            Get
                ' Reads the host's runtime on every call rather than caching it. The Obsolete
                ' error flag turns each use into a compile error.
                Return _rootHost.FloatRuntimeCore
            End Get
        End Property

#End Region

#Region "Dispose"

        ''' <summary>
        ''' Nothing is skipped, so the Dispose loop never meets a null entry.
        ''' </summary>
        Private Sub RegisterOwnedDisposable(value As IDisposable)
            If value IsNot Nothing Then
                _ownedDisposables.Add(value)
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The flag is set before children are disposed, so a repeated or re-entrant Dispose
            ' returns at once.
            If _disposed Then Return
            _disposed = True

            ' An exception from one child is logged as diagnostic-only and the loop continues, so
            ' later entries are still disposed.
            For index = _ownedDisposables.Count - 1 To 0 Step -1
                Try
                    _ownedDisposables(index).Dispose()
                Catch ex As Exception
                    Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                End Try
            Next

            ' The properties do not check IsDisposed and keep returning the same facades after
            ' disposal.
            _ownedDisposables.Clear()
        End Sub

#End Region

    End Class

End Namespace
