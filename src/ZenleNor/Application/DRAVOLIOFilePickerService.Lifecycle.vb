' Builds and shows file, folder, drive and target pickers on a Skia root host, either as
' standalone controls or as floats run by the host's float runtime. Every float path goes through
' ShowRequestEx. It rewrites the request's OnClosed so that closing the float releases a per-owner
' count kept in a locked dictionary. That count is raised before the runtime is asked to show. It
' is given back at once when the show throws, returns nothing, is rejected or reports Reused.
' CloseByOwner checks the same count, so it only reaches the runtime for owners that still have a
' counted float. Each Show pair has a plain form that returns a handle and throws on rejection,
' and an Ex form that returns the full show result.
Option Strict On
Option Explicit On

Imports System.Runtime.CompilerServices
Imports SkiaSharp
Imports ZenleNor.Components
Imports ZenleNor.Diagnostics
Imports ZenleNor.FileSystem
Imports ZenleNor.FloatRuntime
Imports ZenleNor.Host

Namespace ZenleNor.Application
    ''' <summary>
    ''' Holds one root host for its whole life. Its only other state is the owner counts and the
    ''' wrapper table, both changed by the show and close paths below.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFilePickerService

        ''' <summary>
        ''' Supplies the float runtime, the surface viewport, pixel-to-logical conversion and redraw
        ''' requests. It is set once in the constructor and is never null afterwards.
        ''' </summary>
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        ''' <summary>
        ''' Lock object for every read and write of _activeOwnerKeys; the dictionary itself is never
        ''' locked directly.
        ''' </summary>
        Private ReadOnly _ownerGate As New Object()
        ''' <summary>
        ''' Count of floats currently tracked for each normalized owner key. A key is removed rather
        ''' than left at zero, so ContainsKey means at least one. Ordinal comparison makes keys
        ''' case-sensitive, so "Editor" and "editor" are counted apart.
        ''' </summary>
        Private ReadOnly _activeOwnerKeys As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        ''' <summary>
        ''' Maps each OnClosed wrapper installed by ProtectOwnedRequest to the callback it wraps.
        ''' </summary>
        Private ReadOnly _wrappedOnClosed As New ConditionalWeakTable(Of Action(Of DRAVOLIOFloatClosedEventArgs), Action(Of DRAVOLIOFloatClosedEventArgs))()

        ''' <summary>
        ''' Rejects a null host up front, because every other member dereferences _rootHost without
        ''' checking it.
        ''' </summary>
        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            _rootHost = rootHost
        End Sub

#Region "Creation  Compatibility"

        ''' <summary>
        ''' Returns a picker control that is not shown as a float and is not tied to any owner key.
        ''' Options go through SafeClone before the control sees them. The control takes the host
        ''' viewport as its bounds only when that viewport is usable.
        ''' </summary>
        Friend Function Create(options As DRAVOLIOFilePickerOptions) As DRAVOLIOFilePickerControl
            Dim safeOptions As DRAVOLIOFilePickerOptions = DRAVOLIOFilePickerOptions.SafeClone(options)
            Dim picker As New DRAVOLIOFilePickerControl(safeOptions)
            ApplyDefaultBounds(picker)

            ' A redraw is requested even though the new control is not yet shown anywhere; a
            ' failure here is swallowed inside RequestInvalidate.
            RequestInvalidate()

            Return picker
        End Function

        ''' <summary>
        ''' Each of the following factory methods only picks the matching DRAVOLIOFilePickerOptions
        ''' factory and hands its result to Create. Defaults such as the title and the "*.*" filter
        ''' live in these signatures.
        ''' </summary>
        Friend Function OpenFile(
            Optional title As String = "Open File",
            Optional initialPath As String = "",
            Optional filter As String = "*.*",
            Optional showHidden As Boolean = False,
            Optional allowMultiSelect As Boolean = False,
            Optional footerText As String = "",
            Optional primaryButtonText As String = "") As DRAVOLIOFilePickerControl

            Return Create(
                DRAVOLIOFilePickerOptions.OpenFile(
                    title,
                    initialPath,
                    filter,
                    showHidden,
                    allowMultiSelect,
                    footerText,
                    primaryButtonText))
        End Function

        ''' <summary>
        ''' Arguments are passed by position, and primaryButtonText goes before footerText, the
        ''' reverse of the OpenFile call. Any reordering must follow the options factory's own
        ''' parameter order.
        ''' </summary>
        Friend Function SaveFile(
            Optional title As String = "Save File",
            Optional initialPath As String = "",
            Optional filter As String = "*.*",
            Optional fileName As String = "",
            Optional confirmOverwrite As Boolean = True,
            Optional showHidden As Boolean = False,
            Optional primaryButtonText As String = "",
            Optional footerText As String = "") As DRAVOLIOFilePickerControl

            Return Create(
                DRAVOLIOFilePickerOptions.SaveFile(
                    title,
                    initialPath,
                    filter,
                    fileName,
                    confirmOverwrite,
                    showHidden,
                    primaryButtonText,
                    footerText))
        End Function

        Friend Function PickFolder(
            Optional title As String = "Select Folder",
            Optional initialPath As String = "",
            Optional showHidden As Boolean = False,
            Optional primaryButtonText As String = "",
            Optional acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional footerText As String = "") As DRAVOLIOFilePickerControl

            Return Create(
                DRAVOLIOFilePickerOptions.FolderPicker(
                    title,
                    initialPath,
                    showHidden,
                    primaryButtonText,
                    acceptCurrentPathWhenNoSelection,
                    footerText))
        End Function

        ''' <summary>
        ''' targetKinds is the only argument without a default and is passed straight to
        ''' TargetsPicker. The remaining options match those of the folder picker.
        ''' </summary>
        Friend Function PickTargets(
            targetKinds As DRAVOLIOFileSystemSelectionKinds,
            Optional title As String = "Select Targets",
            Optional initialPath As String = "",
            Optional showHidden As Boolean = False,
            Optional allowMultiSelect As Boolean = False,
            Optional primaryButtonText As String = "",
            Optional acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional footerText As String = "") As DRAVOLIOFilePickerControl

            Return Create(
                DRAVOLIOFilePickerOptions.TargetsPicker(
                    targetKinds,
                    title,
                    initialPath,
                    showHidden,
                    allowMultiSelect,
                    primaryButtonText,
                    acceptCurrentPathWhenNoSelection,
                    footerText))
        End Function

        Friend Function PickDrive(
            Optional title As String = "Select Drive",
            Optional initialPath As String = "",
            Optional showHidden As Boolean = False,
            Optional allowMultiSelect As Boolean = False,
            Optional primaryButtonText As String = "",
            Optional footerText As String = "") As DRAVOLIOFilePickerControl

            Return Create(
                DRAVOLIOFilePickerOptions.DrivePicker(
                    title,
                    initialPath,
                    showHidden,
                    allowMultiSelect,
                    primaryButtonText,
                    footerText))
        End Function

        ''' <summary>
        ''' Unlike PickTargets, this has no allowMultiSelect parameter, so MultiFolderPicker
        ''' receives no multi-select flag from here.
        ''' </summary>
        Friend Function PickFolders(
            Optional title As String = "Select Folders",
            Optional initialPath As String = "",
            Optional showHidden As Boolean = False,
            Optional primaryButtonText As String = "",
            Optional acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional footerText As String = "") As DRAVOLIOFilePickerControl

            Return Create(
                DRAVOLIOFilePickerOptions.MultiFolderPicker(
                    title,
                    initialPath,
                    showHidden,
                    primaryButtonText,
                    acceptCurrentPathWhenNoSelection,
                    footerText))
        End Function

        ''' <summary>
        ''' allowMultiSelect defaults to True here, unlike the other pickers, so a caller relying on
        ''' defaults gets multi-selection.
        ''' </summary>
        Friend Function PickFolderOrDrive(
            Optional title As String = "Select Targets",
            Optional initialPath As String = "",
            Optional showHidden As Boolean = False,
            Optional allowMultiSelect As Boolean = True,
            Optional primaryButtonText As String = "",
            Optional acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional footerText As String = "") As DRAVOLIOFilePickerControl

            Return Create(
                DRAVOLIOFilePickerOptions.FolderAndDrivePicker(
                    title,
                    initialPath,
                    showHidden,
                    allowMultiSelect,
                    primaryButtonText,
                    acceptCurrentPathWhenNoSelection,
                    footerText))
        End Function

#End Region

#Region "Float Show  Compatibility"

        ''' <summary>
        ''' Forwards everything by name to ShowOpenFileEx and converts the result with
        ''' ToCompatibilityFloatHandle. A rejected show therefore surfaces as
        ''' InvalidOperationException rather than as a status. The other non-Ex Show methods below
        ''' follow the same pattern.
        ''' </summary>
        Friend Function ShowOpenFile(
            ownerKey As String,
            Optional title As String = "Open File",
            Optional initialPath As String = "",
            Optional filter As String = "*.*",
            Optional showHidden As Boolean = False,
            Optional allowMultiSelect As Boolean = False,
            Optional footerText As String = "",
            Optional primaryButtonText As String = "",
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityFloatHandle(
                ShowOpenFileEx(
                    ownerKey:=ownerKey,
                    title:=title,
                    initialPath:=initialPath,
                    filter:=filter,
                    showHidden:=showHidden,
                    allowMultiSelect:=allowMultiSelect,
                    footerText:=footerText,
                    primaryButtonText:=primaryButtonText,
                    onOpened:=onOpened,
                    onClosed:=onClosed,
                    onAccepted:=onAccepted,
                    onCancelled:=onCancelled))
        End Function

        ''' <summary>
        ''' Builds a float request from the arguments and shows it through ShowRequestEx. The three
        ''' result callbacks are merged into the single OnClosed callback that the request carries.
        ''' </summary>
        Friend Function ShowOpenFileEx(
            ownerKey As String,
            Optional title As String = "Open File",
            Optional initialPath As String = "",
            Optional filter As String = "*.*",
            Optional showHidden As Boolean = False,
            Optional allowMultiSelect As Boolean = False,
            Optional footerText As String = "",
            Optional primaryButtonText As String = "",
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatShowResult

            ' The owner key is normalized before the builder sees it, so a blank key becomes the
            ' service default. ShowRequestEx normalizes it again, which leaves an
            ' already-normalized key unchanged.
            Dim request = DRAVOLIOFilePickerFloatRequestBuilder.OpenFile(
                _rootHost,
                NormalizeOwnerKey(ownerKey),
                title,
                initialPath,
                filter,
                showHidden,
                allowMultiSelect,
                footerText,
                primaryButtonText,
                onOpened,
                ComposeFilePickerClosedCallback(onClosed, onAccepted, onCancelled))

            Return ShowRequestEx(request)
        End Function

        ''' <summary>
        ''' Same shape as ShowOpenFile with save options; fileName and confirmOverwrite pass through
        ''' the Ex method into the request builder only.
        ''' </summary>
        Friend Function ShowSaveFile(
            ownerKey As String,
            Optional title As String = "Save File",
            Optional initialPath As String = "",
            Optional filter As String = "*.*",
            Optional fileName As String = "",
            Optional confirmOverwrite As Boolean = True,
            Optional showHidden As Boolean = False,
            Optional primaryButtonText As String = "",
            Optional footerText As String = "",
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityFloatHandle(
                ShowSaveFileEx(
                    ownerKey:=ownerKey,
                    title:=title,
                    initialPath:=initialPath,
                    filter:=filter,
                    fileName:=fileName,
                    confirmOverwrite:=confirmOverwrite,
                    showHidden:=showHidden,
                    primaryButtonText:=primaryButtonText,
                    footerText:=footerText,
                    onOpened:=onOpened,
                    onClosed:=onClosed,
                    onAccepted:=onAccepted,
                    onCancelled:=onCancelled))
        End Function

        Friend Function ShowSaveFileEx(
            ownerKey As String,
            Optional title As String = "Save File",
            Optional initialPath As String = "",
            Optional filter As String = "*.*",
            Optional fileName As String = "",
            Optional confirmOverwrite As Boolean = True,
            Optional showHidden As Boolean = False,
            Optional primaryButtonText As String = "",
            Optional footerText As String = "",
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatShowResult

            ' As in the standalone SaveFile factory, primaryButtonText is passed ahead of
            ' footerText. The builder's parameter order governs, not this method's.
            Dim request = DRAVOLIOFilePickerFloatRequestBuilder.SaveFile(
                _rootHost,
                NormalizeOwnerKey(ownerKey),
                title,
                initialPath,
                filter,
                fileName,
                confirmOverwrite,
                showHidden,
                primaryButtonText,
                footerText,
                onOpened,
                ComposeFilePickerClosedCallback(onClosed, onAccepted, onCancelled))

            Return ShowRequestEx(request)
        End Function

        ''' <summary>
        ''' acceptCurrentPathWhenNoSelection is forwarded unchanged; nothing in this service reads
        ''' it.
        ''' </summary>
        Friend Function ShowPickFolder(
            ownerKey As String,
            Optional title As String = "Select Folder",
            Optional initialPath As String = "",
            Optional showHidden As Boolean = False,
            Optional primaryButtonText As String = "",
            Optional acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional footerText As String = "",
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityFloatHandle(
                ShowPickFolderEx(
                    ownerKey:=ownerKey,
                    title:=title,
                    initialPath:=initialPath,
                    showHidden:=showHidden,
                    primaryButtonText:=primaryButtonText,
                    acceptCurrentPathWhenNoSelection:=acceptCurrentPathWhenNoSelection,
                    footerText:=footerText,
                    onOpened:=onOpened,
                    onClosed:=onClosed,
                    onAccepted:=onAccepted,
                    onCancelled:=onCancelled))
        End Function

        ''' <summary>
        ''' Produces the folder request with the same normalized key and composed close callback as
        ''' the other Ex methods, then shares their show path.
        ''' </summary>
        Friend Function ShowPickFolderEx(
            ownerKey As String,
            Optional title As String = "Select Folder",
            Optional initialPath As String = "",
            Optional showHidden As Boolean = False,
            Optional primaryButtonText As String = "",
            Optional acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional footerText As String = "",
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatShowResult

            Dim request = DRAVOLIOFilePickerFloatRequestBuilder.PickFolder(
                _rootHost,
                NormalizeOwnerKey(ownerKey),
                title,
                initialPath,
                showHidden,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText,
                onOpened,
                ComposeFilePickerClosedCallback(onClosed, onAccepted, onCancelled))

            Return ShowRequestEx(request)
        End Function

        ''' <summary>
        ''' targetKinds is passed by name to the Ex form and by position, right after the owner key,
        ''' to the builder.
        ''' </summary>
        Friend Function ShowPickTargets(
            ownerKey As String,
            targetKinds As DRAVOLIOFileSystemSelectionKinds,
            Optional title As String = "Select Targets",
            Optional initialPath As String = "",
            Optional showHidden As Boolean = False,
            Optional allowMultiSelect As Boolean = False,
            Optional primaryButtonText As String = "",
            Optional acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional footerText As String = "",
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityFloatHandle(
                ShowPickTargetsEx(
                    ownerKey:=ownerKey,
                    targetKinds:=targetKinds,
                    title:=title,
                    initialPath:=initialPath,
                    showHidden:=showHidden,
                    allowMultiSelect:=allowMultiSelect,
                    primaryButtonText:=primaryButtonText,
                    acceptCurrentPathWhenNoSelection:=acceptCurrentPathWhenNoSelection,
                    footerText:=footerText,
                    onOpened:=onOpened,
                    onClosed:=onClosed,
                    onAccepted:=onAccepted,
                    onCancelled:=onCancelled))
        End Function

        Friend Function ShowPickTargetsEx(
            ownerKey As String,
            targetKinds As DRAVOLIOFileSystemSelectionKinds,
            Optional title As String = "Select Targets",
            Optional initialPath As String = "",
            Optional showHidden As Boolean = False,
            Optional allowMultiSelect As Boolean = False,
            Optional primaryButtonText As String = "",
            Optional acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional footerText As String = "",
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatShowResult

            Dim request = DRAVOLIOFilePickerFloatRequestBuilder.PickTargets(
                _rootHost,
                NormalizeOwnerKey(ownerKey),
                targetKinds,
                title,
                initialPath,
                showHidden,
                allowMultiSelect,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText,
                onOpened,
                ComposeFilePickerClosedCallback(onClosed, onAccepted, onCancelled))

            Return ShowRequestEx(request)
        End Function

        ''' <summary>
        ''' The drive variants take no acceptCurrentPathWhenNoSelection argument, so none is
        ''' forwarded to the builder.
        ''' </summary>
        Friend Function ShowPickDrive(
            ownerKey As String,
            Optional title As String = "Select Drive",
            Optional initialPath As String = "",
            Optional showHidden As Boolean = False,
            Optional allowMultiSelect As Boolean = False,
            Optional primaryButtonText As String = "",
            Optional footerText As String = "",
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityFloatHandle(
                ShowPickDriveEx(
                    ownerKey:=ownerKey,
                    title:=title,
                    initialPath:=initialPath,
                    showHidden:=showHidden,
                    allowMultiSelect:=allowMultiSelect,
                    primaryButtonText:=primaryButtonText,
                    footerText:=footerText,
                    onOpened:=onOpened,
                    onClosed:=onClosed,
                    onAccepted:=onAccepted,
                    onCancelled:=onCancelled))
        End Function

        ''' <summary>
        ''' Builds the drive request with multi-select passed through and hands it to the shared
        ''' show path.
        ''' </summary>
        Friend Function ShowPickDriveEx(
            ownerKey As String,
            Optional title As String = "Select Drive",
            Optional initialPath As String = "",
            Optional showHidden As Boolean = False,
            Optional allowMultiSelect As Boolean = False,
            Optional primaryButtonText As String = "",
            Optional footerText As String = "",
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatShowResult

            Dim request = DRAVOLIOFilePickerFloatRequestBuilder.PickDrive(
                _rootHost,
                NormalizeOwnerKey(ownerKey),
                title,
                initialPath,
                showHidden,
                allowMultiSelect,
                primaryButtonText,
                footerText,
                onOpened,
                ComposeFilePickerClosedCallback(onClosed, onAccepted, onCancelled))

            Return ShowRequestEx(request)
        End Function

        ''' <summary>
        ''' The folders variants have no allowMultiSelect parameter, and the builder is called
        ''' without one.
        ''' </summary>
        Friend Function ShowPickFolders(
            ownerKey As String,
            Optional title As String = "Select Folders",
            Optional initialPath As String = "",
            Optional showHidden As Boolean = False,
            Optional primaryButtonText As String = "",
            Optional acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional footerText As String = "",
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityFloatHandle(
                ShowPickFoldersEx(
                    ownerKey:=ownerKey,
                    title:=title,
                    initialPath:=initialPath,
                    showHidden:=showHidden,
                    primaryButtonText:=primaryButtonText,
                    acceptCurrentPathWhenNoSelection:=acceptCurrentPathWhenNoSelection,
                    footerText:=footerText,
                    onOpened:=onOpened,
                    onClosed:=onClosed,
                    onAccepted:=onAccepted,
                    onCancelled:=onCancelled))
        End Function

        Friend Function ShowPickFoldersEx(
            ownerKey As String,
            Optional title As String = "Select Folders",
            Optional initialPath As String = "",
            Optional showHidden As Boolean = False,
            Optional primaryButtonText As String = "",
            Optional acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional footerText As String = "",
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatShowResult

            Dim request = DRAVOLIOFilePickerFloatRequestBuilder.PickFolders(
                _rootHost,
                NormalizeOwnerKey(ownerKey),
                title,
                initialPath,
                showHidden,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText,
                onOpened,
                ComposeFilePickerClosedCallback(onClosed, onAccepted, onCancelled))

            Return ShowRequestEx(request)
        End Function

        ''' <summary>
        ''' allowMultiSelect defaults to True, matching PickFolderOrDrive.
        ''' </summary>
        Friend Function ShowPickFolderOrDrive(
            ownerKey As String,
            Optional title As String = "Select Targets",
            Optional initialPath As String = "",
            Optional showHidden As Boolean = False,
            Optional allowMultiSelect As Boolean = True,
            Optional primaryButtonText As String = "",
            Optional acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional footerText As String = "",
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityFloatHandle(
                ShowPickFolderOrDriveEx(
                    ownerKey:=ownerKey,
                    title:=title,
                    initialPath:=initialPath,
                    showHidden:=showHidden,
                    allowMultiSelect:=allowMultiSelect,
                    primaryButtonText:=primaryButtonText,
                    acceptCurrentPathWhenNoSelection:=acceptCurrentPathWhenNoSelection,
                    footerText:=footerText,
                    onOpened:=onOpened,
                    onClosed:=onClosed,
                    onAccepted:=onAccepted,
                    onCancelled:=onCancelled))
        End Function

        ''' <summary>
        ''' Builds the folder-or-drive request and shows it through ShowRequestEx like every other
        ''' Ex method.
        ''' </summary>
        Friend Function ShowPickFolderOrDriveEx(
            ownerKey As String,
            Optional title As String = "Select Targets",
            Optional initialPath As String = "",
            Optional showHidden As Boolean = False,
            Optional allowMultiSelect As Boolean = True,
            Optional primaryButtonText As String = "",
            Optional acceptCurrentPathWhenNoSelection As Boolean = False,
            Optional footerText As String = "",
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatShowResult

            Dim request = DRAVOLIOFilePickerFloatRequestBuilder.PickFolderOrDrive(
                _rootHost,
                NormalizeOwnerKey(ownerKey),
                title,
                initialPath,
                showHidden,
                allowMultiSelect,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText,
                onOpened,
                ComposeFilePickerClosedCallback(onClosed, onAccepted, onCancelled))

            Return ShowRequestEx(request)
        End Function

        ''' <summary>
        ''' Accepts a prebuilt request and applies the same owner tracking as the typed methods;
        ''' rejection becomes an exception.
        ''' </summary>
        Friend Function ShowRequest(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle
            Return ToCompatibilityFloatHandle(ShowRequestEx(request))
        End Function

        ''' <summary>
        ''' Order matters here. The request is wrapped first so that its OnClosed releases the owner
        ''' count. Then the count is raised, and only then is the runtime called. Any outcome other
        ''' than an accepted, non-reused show gives the count back before returning.
        ''' </summary>
        Friend Function ShowRequestEx(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatShowResult
            If request Is Nothing Then
                Throw New ArgumentNullException(NameOf(request))
            End If

            ' Changes the caller's request object itself. After this call its OwnerKey is
            ' normalized and its OnClosed releases one count when it runs.
            Dim protectedRequest = ProtectOwnedRequest(request)
            ' Read back from the protected request, which already holds the normalized key;
            ' normalizing again does not change it.
            Dim ownerKey = NormalizeOwnerKey(protectedRequest.OwnerKey)
            Dim showResult As DRAVOLIOFloatShowResult = Nothing

            ' Counting before ShowEx matters if the runtime runs OnClosed during ShowEx. The
            ' wrapper then finds a count to release, instead of a missing key followed by a count
            ' that is never released.
            RegisterOwnerKey(ownerKey)

            Try
                showResult = _rootHost.FloatRuntimeCore.ShowEx(protectedRequest)

                ' A null result is turned into a Rejected status rather than returned as Nothing,
                ' so Ex callers get a result object on this branch.
                If showResult Is Nothing Then
                    UnregisterOwnerKey(ownerKey)
                    Return DRAVOLIOFloatShowResult.Rejected("FloatRuntime returned no show result.")
                End If

                ' A rejected show, or one reporting Reused, gives back the count added above. The
                ' count stays raised only for an accepted show with another status, to be released
                ' later by the wrapper from ProtectOwnedRequest.
                If Not showResult.IsAccepted OrElse
                   showResult.Status = DRAVOLIOFloatShowStatus.Reused Then

                    UnregisterOwnerKey(ownerKey)
                End If
            Catch ex As Exception
                ' The silencer call reports the exception, and the Throw below still sends the
                ' original exception out of this method.
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                    ex,
                    Nothing,
                    NameOf(ShowRequestEx),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Application\DRAVOLIOFilePickerService.Lifecycle.vb",
                    51)

                ' Gives back the count before rethrowing, since the runtime produced no result for
                ' this request.
                UnregisterOwnerKey(ownerKey)
                Throw
            End Try

            ' A null result already returned above, so showResult is set here. A redraw is
            ' requested only when the result carries a handle.
            If showResult.HasHandle Then
                RequestInvalidate()
            End If

            Return showResult
        End Function

        ''' <summary>
        ''' The caller's request object is changed in place: its OwnerKey is normalized and its
        ''' OnClosed is replaced by a wrapper. If the same instance is shown again, the earlier
        ''' wrapper is replaced rather than wrapped, so each close releases one count.
        ''' </summary>
        Private Function ProtectOwnedRequest(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatRequest
            If request Is Nothing Then
                Throw New ArgumentNullException(NameOf(request))
            End If

            ' Normalized once and captured by the wrapper, so the key released on close is the key
            ' counted in ShowRequestEx even if OwnerKey is later changed.
            Dim ownerKey = NormalizeOwnerKey(request.OwnerKey)
            Dim originalOnClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = request.OnClosed
            Dim unwrapped As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing

            ' Suppose a request is shown twice. On the second call its OnClosed is the first
            ' wrapper, and the table maps it back to the caller's callback. The new wrapper then
            ' calls that callback once and releases once, not twice.
            If originalOnClosed IsNot Nothing AndAlso
               _wrappedOnClosed.TryGetValue(originalOnClosed, unwrapped) Then
                originalOnClosed = unwrapped
            End If

            request.OwnerKey = ownerKey
            ' The replacement runs the caller's callback and then releases the count in Finally.
            ' The release therefore happens even when the callback throws, and that exception
            ' still reaches whoever ran OnClosed.
            request.OnClosed =
                Sub(args As DRAVOLIOFloatClosedEventArgs)
                    Try
                        If originalOnClosed IsNot Nothing Then
                            originalOnClosed(args)
                        End If
                    Finally
                        UnregisterOwnerKey(ownerKey)
                    End Try
                End Sub

            ' The key is the freshly created wrapper delegate, so Add does not meet an existing
            ' key. The table holds its keys weakly, so an entry lasts only as long as its wrapper.
            _wrappedOnClosed.Add(request.OnClosed, originalOnClosed)

            Return request
        End Function

        ''' <summary>
        ''' A missing key reads as zero through TryGetValue, so the first registration stores 1 and
        ''' each later one adds 1.
        ''' </summary>
        Private Sub RegisterOwnerKey(ownerKey As String)
            Dim normalized = NormalizeOwnerKey(ownerKey)

            SyncLock _ownerGate
                Dim count = 0
                _activeOwnerKeys.TryGetValue(normalized, count)
                _activeOwnerKeys(normalized) = count + 1
            End SyncLock
        End Sub

        ''' <summary>
        ''' Decrements under the lock. An unknown key is ignored, and a count of 1 removes the key.
        ''' For example, a count of 2 goes to 1 and then the key is removed; a further call finds no
        ''' key and does nothing, so extra releases never go below zero.
        ''' </summary>
        Private Sub UnregisterOwnerKey(ownerKey As String)
            Dim normalized = NormalizeOwnerKey(ownerKey)

            SyncLock _ownerGate
                Dim count = 0

                If Not _activeOwnerKeys.TryGetValue(normalized, count) Then
                    Return
                End If

                If count <= 1 Then
                    _activeOwnerKeys.Remove(normalized)
                    Return
                End If

                _activeOwnerKeys(normalized) = count - 1
            End SyncLock
        End Sub

        ''' <summary>
        ''' True while at least one count remains for the normalized key.
        ''' </summary>
        Private Function IsActiveOwnerKey(ownerKey As String) As Boolean
            Dim normalized = NormalizeOwnerKey(ownerKey)

            SyncLock _ownerGate
                Return _activeOwnerKeys.ContainsKey(normalized)
            End SyncLock
        End Function

        ''' <summary>
        ''' Nothing in gives Nothing out, and a Rejected status throws with the runtime's reason.
        ''' Every other status returns Handle as it is.
        ''' </summary>
        Private Shared Function ToCompatibilityFloatHandle(result As DRAVOLIOFloatShowResult) As DRAVOLIOFloatHandle
            If result Is Nothing Then
                Return Nothing
            End If

            If result.Status = DRAVOLIOFloatShowStatus.Rejected Then
                Throw New InvalidOperationException("Float show rejected: " & result.Reason)
            End If

            Return result.Handle
        End Function

        ''' <summary>
        ''' A null handle reports not open without asking the runtime.
        ''' </summary>
        Friend Function IsOpen(handle As DRAVOLIOFloatHandle) As Boolean
            If handle Is Nothing Then
                Return False
            End If

            Return _rootHost.FloatRuntimeCore.IsOpen(handle)
        End Function

        ''' <summary>
        ''' Closes one float and ignores a null handle. The owner count is not touched here; it is
        ''' released by the wrapped OnClosed if the runtime invokes it.
        ''' </summary>
        Friend Sub Close(
            handle As DRAVOLIOFloatHandle,
            Optional reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic
        )
            If handle Is Nothing Then
                Return
            End If

            _rootHost.FloatRuntimeCore.Close(handle, reason)
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Forwards to the runtime only while this service still counts a float for the owner.
        ''' Owners that never showed through here, or whose floats have all closed, cause no runtime
        ''' call and no redraw.
        ''' </summary>
        Friend Sub CloseByOwner(
            ownerKey As String,
            Optional reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic
        )
            Dim normalized = NormalizeOwnerKey(ownerKey)

            If Not IsActiveOwnerKey(normalized) Then
                Return
            End If

            _rootHost.FloatRuntimeCore.CloseByOwner(normalized, reason)
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Merges the three caller callbacks into one closed handler. It returns Nothing when all
        ''' three are absent, so the builder receives no callback.
        ''' </summary>
        Private Shared Function ComposeFilePickerClosedCallback(
            onClosed As Action(Of DRAVOLIOFloatClosedEventArgs),
            onAccepted As Action(Of DRAVOLIOFilePickerResult),
            onCancelled As Action
        ) As Action(Of DRAVOLIOFloatClosedEventArgs)

            If onClosed Is Nothing AndAlso
               onAccepted Is Nothing AndAlso
               onCancelled Is Nothing Then
                Return Nothing
            End If

            ' onClosed always runs first with the raw args; then at most one of onAccepted or
            ' onCancelled runs. For example, a close with WasAccepted True but a Result value that
            ' is not a DRAVOLIOFilePickerResult yields no accepted result, so onCancelled runs.
            Return Sub(args As DRAVOLIOFloatClosedEventArgs)
                       If onClosed IsNot Nothing Then
                           onClosed(args)
                       End If

                       Dim acceptedResult = TryGetAcceptedFilePickerResult(args)

                       ' If a result is accepted but onAccepted is absent, nothing further runs;
                       ' onCancelled is not used as a fallback.
                       If acceptedResult IsNot Nothing Then
                           If onAccepted IsNot Nothing Then
                               onAccepted(acceptedResult)
                           End If
                       ElseIf onCancelled IsNot Nothing Then
                           onCancelled()
                       End If
                   End Sub
        End Function

        ''' <summary>
        ''' Returns a result only when every check passes: args are present, the close is flagged
        ''' accepted, the Result value is non-null and of type DRAVOLIOFilePickerResult, and that
        ''' result's own Accepted flag is set. Any failed check gives Nothing, which the composed
        ''' callback treats as a cancel.
        ''' </summary>
        Private Shared Function TryGetAcceptedFilePickerResult(
            args As DRAVOLIOFloatClosedEventArgs
        ) As DRAVOLIOFilePickerResult

            If args Is Nothing Then
                Return Nothing
            End If

            If Not args.WasAccepted Then
                Return Nothing
            End If

            If args.Result Is Nothing OrElse args.Result.Value Is Nothing Then
                Return Nothing
            End If

            Dim filePickerResult =
                TryCast(args.Result.Value, DRAVOLIOFilePickerResult)

            If filePickerResult Is Nothing Then
                Return Nothing
            End If

            If Not filePickerResult.Accepted Then
                Return Nothing
            End If

            Return filePickerResult
        End Function

        ''' <summary>
        ''' Trims surrounding whitespace, and null, empty or blank keys map to one shared default.
        ''' For example, "  tools " becomes "tools" and "   " becomes "DRAVOLIO.FilePicker.Service".
        ''' All unnamed callers therefore share one owner count and are closed together by
        ''' CloseByOwner with a blank key.
        ''' </summary>
        Private Shared Function NormalizeOwnerKey(ownerKey As String) As String
            Dim normalized = (If(ownerKey, String.Empty)).Trim()

            If normalized.Length = 0 Then
                Return "DRAVOLIO.FilePicker.Service"
            End If

            Return normalized
        End Function

#End Region

#Region "Host Float Geometry"

        ''' <summary>
        ''' Gets the surface viewport from the host in pixels, passing 0F, and converts it to
        ''' logical units.
        ''' </summary>
        Friend Function GetDefaultAvailableBoundsLogical() As SKRect
            Return _rootHost.PxToLogical(_rootHost.GetSurfaceViewportPx(0F))
        End Function

        ''' <summary>
        ''' Leaves the picker's bounds untouched when the viewport is empty or no more than 1
        ''' logical unit in either dimension. For example, a 0.8 by 600 rectangle is skipped, while
        ''' 1024 by 768 is applied as the local layout bounds.
        ''' </summary>
        Private Sub ApplyDefaultBounds(picker As DRAVOLIOFilePickerControl)
            If picker Is Nothing Then
                Return
            End If

            Dim bounds = GetDefaultAvailableBoundsLogical()

            If bounds.IsEmpty OrElse bounds.Width <= 1F OrElse bounds.Height <= 1F Then
                Return
            End If

            picker.SetLocalLayoutBoundsInternal(bounds)
        End Sub

#End Region

#Region "Internal"

        ''' <summary>
        ''' Wraps the host's redraw request so that a failure is passed to the silencer and not
        ''' rethrown. Create, Close, CloseByOwner and ShowRequestEx then carry on as if the redraw
        ''' had been requested.
        ''' </summary>
        Private Sub RequestInvalidate()
            Try
                _rootHost.RequestInvalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                    ex,
                    Nothing,
                    NameOf(RequestInvalidate),
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\DRAVOLIOSystem\Application\DRAVOLIOFilePickerService.Lifecycle.vb",
                    236)
            End Try
        End Sub

#End Region

    End Class
End Namespace
