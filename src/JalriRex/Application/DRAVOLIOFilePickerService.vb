' Builds file pickers in two ways. Create and the preset methods from OpenFile to
' PickFolderOrDrive return a picker control, built from FilePickerOptions and sized to the host
' viewport. The Show methods instead build a float request with
' DRAVOLIOFilePickerFloatRequestBuilder, hand it to the root host's float runtime and return the
' handle it gives back. Both paths end by asking the root host to redraw, and any failure of that
' request is swallowed. Separate accepted and cancelled callbacks are folded into the one closed
' callback the request carries, and the root host from the constructor is the only state.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.IO
Imports JalriRex.Host
Imports JalriRex.FloatRuntime
Imports JalriRex.FileSystem

Namespace JalriRex.Application

''' <summary>
''' Every host call goes through the one root host fixed at construction; the class keeps no other
''' state, so one instance can build any number of pickers.
''' </summary>
Friend NotInheritable Class DRAVOLIOFilePickerService
    Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost

    Friend Sub New(ByVal rootHost As DRAVOLIOSkiaRootHost)
        ' Rejecting Nothing here is what lets every other member use _rootHost without its own
        ' check.
        If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
        _rootHost = rootHost
    End Sub

    ''' <summary>
    ''' Create does no null check of its own on options; whatever FilePickerOptions.SafeClone does
    ''' with Nothing decides. The control is built from the value SafeClone returns, not from
    ''' options as passed in.
    ''' </summary>
    Friend Function Create(ByVal options As FilePickerOptions) As JalriRex.Components.DRAVOLIOFilePickerControl
        Dim normalized As FilePickerOptions = FilePickerOptions.SafeClone(options)
        Dim picker As New JalriRex.Components.DRAVOLIOFilePickerControl(normalized)
        ' If the viewport is empty or too small, ApplyDefaultBounds leaves the control's bounds as
        ' its constructor set them, so a caller must not assume the picker always fills the
        ' viewport.
        ApplyDefaultBounds(picker)
        RequestInvalidate()
        Return picker
    End Function

    ''' <summary>
    ''' The preset methods only map their arguments onto a FilePickerOptions factory and go through
    ''' Create. Mind the positional order: OpenFile takes footerText before primaryButtonText, while
    ''' SaveFile takes them the other way round.
    ''' </summary>
    Friend Function OpenFile(Optional ByVal title As String = "Open File",
                             Optional ByVal initialPath As String = "",
                             Optional ByVal filter As String = "*.*",
                             Optional ByVal showHidden As Boolean = False,
                             Optional ByVal allowMultiSelect As Boolean = False,
                             Optional ByVal footerText As String = "",
                             Optional ByVal primaryButtonText As String = "") As JalriRex.Components.DRAVOLIOFilePickerControl
        Return Create(FilePickerOptions.OpenFile(title, initialPath, filter, showHidden,
                                                 allowMultiSelect, footerText, primaryButtonText))
    End Function

    ''' <summary>
    ''' confirmOverwrite defaults to True here. fileName is passed through to
    ''' FilePickerOptions.SaveFile as given; the empty default is not replaced with anything.
    ''' </summary>
    Friend Function SaveFile(Optional ByVal title As String = "Save File",
                             Optional ByVal initialPath As String = "",
                             Optional ByVal filter As String = "*.*",
                             Optional ByVal fileName As String = "",
                             Optional ByVal confirmOverwrite As Boolean = True,
                             Optional ByVal showHidden As Boolean = False,
                             Optional ByVal primaryButtonText As String = "",
                             Optional ByVal footerText As String = "") As JalriRex.Components.DRAVOLIOFilePickerControl
        Return Create(FilePickerOptions.SaveFile(title, initialPath, filter, fileName, confirmOverwrite,
                                                 showHidden, primaryButtonText, footerText))
    End Function

    ''' <summary>
    ''' acceptCurrentPathWhenNoSelection is forwarded unchanged. What it does when nothing is
    ''' selected is decided by FilePickerOptions and the control, not here.
    ''' </summary>
    Friend Function PickFolder(Optional ByVal title As String = "Select Folder",
                               Optional ByVal initialPath As String = "",
                               Optional ByVal showHidden As Boolean = False,
                               Optional ByVal primaryButtonText As String = "",
                               Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
                               Optional ByVal footerText As String = "") As JalriRex.Components.DRAVOLIOFilePickerControl
        Return Create(FilePickerOptions.FolderPicker(title, initialPath, showHidden, primaryButtonText,
                                                     acceptCurrentPathWhenNoSelection, footerText))
    End Function

    ''' <summary>
    ''' targetKinds is the only required argument of the presets, and it goes first, unlike every
    ''' other parameter list here.
    ''' </summary>
    Friend Function PickTargets(ByVal targetKinds As FileSystemSelectionKinds,
                                Optional ByVal title As String = "Select Targets",
                                Optional ByVal initialPath As String = "",
                                Optional ByVal showHidden As Boolean = False,
                                Optional ByVal allowMultiSelect As Boolean = False,
                                Optional ByVal primaryButtonText As String = "",
                                Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
                                Optional ByVal footerText As String = "") As JalriRex.Components.DRAVOLIOFilePickerControl
        Return Create(FilePickerOptions.TargetsPicker(targetKinds, title, initialPath, showHidden,
                                                      allowMultiSelect, primaryButtonText,
                                                      acceptCurrentPathWhenNoSelection, footerText))
    End Function

    ''' <summary>
    ''' allowMultiSelect defaults to False here, while PickFolderOrDrive defaults it to True.
    ''' </summary>
    Friend Function PickDrive(Optional ByVal title As String = "Select Drive",
                              Optional ByVal initialPath As String = "",
                              Optional ByVal showHidden As Boolean = False,
                              Optional ByVal allowMultiSelect As Boolean = False,
                              Optional ByVal primaryButtonText As String = "",
                              Optional ByVal footerText As String = "") As JalriRex.Components.DRAVOLIOFilePickerControl
        Return Create(FilePickerOptions.DrivePicker(title, initialPath, showHidden, allowMultiSelect,
                                                    primaryButtonText, footerText))
    End Function

    ''' <summary>
    ''' There is no allowMultiSelect parameter; FilePickerOptions.MultiFolderPicker alone decides
    ''' how many folders may be picked.
    ''' </summary>
    Friend Function PickFolders(Optional ByVal title As String = "Select Folders",
                                Optional ByVal initialPath As String = "",
                                Optional ByVal showHidden As Boolean = False,
                                Optional ByVal primaryButtonText As String = "",
                                Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
                                Optional ByVal footerText As String = "") As JalriRex.Components.DRAVOLIOFilePickerControl
        Return Create(FilePickerOptions.MultiFolderPicker(title, initialPath, showHidden, primaryButtonText,
                                                          acceptCurrentPathWhenNoSelection, footerText))
    End Function

    ''' <summary>
    ''' Same title default as PickTargets, but the kinds are fixed by
    ''' FilePickerOptions.FolderAndDrivePicker and multi-select is on by default.
    ''' </summary>
    Friend Function PickFolderOrDrive(Optional ByVal title As String = "Select Targets",
                                      Optional ByVal initialPath As String = "",
                                      Optional ByVal showHidden As Boolean = False,
                                      Optional ByVal allowMultiSelect As Boolean = True,
                                      Optional ByVal primaryButtonText As String = "",
                                      Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
                                      Optional ByVal footerText As String = "") As JalriRex.Components.DRAVOLIOFilePickerControl
        Return Create(FilePickerOptions.FolderAndDrivePicker(title, initialPath, showHidden, allowMultiSelect,
                                                            primaryButtonText, acceptCurrentPathWhenNoSelection,
                                                            footerText))
    End Function

    ''' <summary>
    ''' Each Show method follows the same steps. It normalizes the owner key, passes onOpened
    ''' straight to the builder, folds onClosed, onAccepted and onCancelled into one closed
    ''' callback, then shows the request through ShowRequest. The argument order mirrors the
    ''' matching preset, with the callbacks added at the end.
    ''' </summary>
    Friend Function ShowOpenFile(ByVal ownerKey As String,
                                 Optional ByVal title As String = "Open File",
                                 Optional ByVal initialPath As String = "",
                                 Optional ByVal filter As String = "*.*",
                                 Optional ByVal showHidden As Boolean = False,
                                 Optional ByVal allowMultiSelect As Boolean = False,
                                 Optional ByVal footerText As String = "",
                                 Optional ByVal primaryButtonText As String = "",
                                 Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                 Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
                                 Optional ByVal onAccepted As Action(Of FilePickerResult) = Nothing,
                                 Optional ByVal onCancelled As Action = Nothing) As DRAVOLIOFloatHandle
        ' NormalizeOwnerKey runs before the builder sees the key, so a Nothing or blank key
        ' reaches the builder as the service's fixed default key rather than as an empty value.
        Dim request As DRAVOLIOFloatRequest = DRAVOLIOFilePickerFloatRequestBuilder.OpenFile(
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

        Return ShowRequest(request)
    End Function

    ''' <summary>
    ''' As with SaveFile, primaryButtonText comes before footerText here, the reverse of
    ''' ShowOpenFile.
    ''' </summary>
    Friend Function ShowSaveFile(ByVal ownerKey As String,
                                 Optional ByVal title As String = "Save File",
                                 Optional ByVal initialPath As String = "",
                                 Optional ByVal filter As String = "*.*",
                                 Optional ByVal fileName As String = "",
                                 Optional ByVal confirmOverwrite As Boolean = True,
                                 Optional ByVal showHidden As Boolean = False,
                                 Optional ByVal primaryButtonText As String = "",
                                 Optional ByVal footerText As String = "",
                                 Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                 Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
                                 Optional ByVal onAccepted As Action(Of FilePickerResult) = Nothing,
                                 Optional ByVal onCancelled As Action = Nothing) As DRAVOLIOFloatHandle
        Dim request As DRAVOLIOFloatRequest = DRAVOLIOFilePickerFloatRequestBuilder.SaveFile(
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

        Return ShowRequest(request)
    End Function

    ''' <summary>
    ''' Same flow as ShowOpenFile; the folder-specific options go to
    ''' DRAVOLIOFilePickerFloatRequestBuilder.PickFolder.
    ''' </summary>
    Friend Function ShowPickFolder(ByVal ownerKey As String,
                                   Optional ByVal title As String = "Select Folder",
                                   Optional ByVal initialPath As String = "",
                                   Optional ByVal showHidden As Boolean = False,
                                   Optional ByVal primaryButtonText As String = "",
                                   Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
                                   Optional ByVal footerText As String = "",
                                   Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                   Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
                                   Optional ByVal onAccepted As Action(Of FilePickerResult) = Nothing,
                                   Optional ByVal onCancelled As Action = Nothing) As DRAVOLIOFloatHandle
        Dim request As DRAVOLIOFloatRequest = DRAVOLIOFilePickerFloatRequestBuilder.PickFolder(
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

        Return ShowRequest(request)
    End Function

    ''' <summary>
    ''' ownerKey and targetKinds are both required; targetKinds is forwarded to the builder without
    ''' checks.
    ''' </summary>
    Friend Function ShowPickTargets(ByVal ownerKey As String,
                                    ByVal targetKinds As FileSystemSelectionKinds,
                                    Optional ByVal title As String = "Select Targets",
                                    Optional ByVal initialPath As String = "",
                                    Optional ByVal showHidden As Boolean = False,
                                    Optional ByVal allowMultiSelect As Boolean = False,
                                    Optional ByVal primaryButtonText As String = "",
                                    Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
                                    Optional ByVal footerText As String = "",
                                    Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                    Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
                                    Optional ByVal onAccepted As Action(Of FilePickerResult) = Nothing,
                                    Optional ByVal onCancelled As Action = Nothing) As DRAVOLIOFloatHandle
        Dim request As DRAVOLIOFloatRequest = DRAVOLIOFilePickerFloatRequestBuilder.PickTargets(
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

        Return ShowRequest(request)
    End Function

    ''' <summary>
    ''' Same flow as ShowOpenFile, with no filter or file name; the drive options go to
    ''' DRAVOLIOFilePickerFloatRequestBuilder.PickDrive.
    ''' </summary>
    Friend Function ShowPickDrive(ByVal ownerKey As String,
                                  Optional ByVal title As String = "Select Drive",
                                  Optional ByVal initialPath As String = "",
                                  Optional ByVal showHidden As Boolean = False,
                                  Optional ByVal allowMultiSelect As Boolean = False,
                                  Optional ByVal primaryButtonText As String = "",
                                  Optional ByVal footerText As String = "",
                                  Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                  Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
                                  Optional ByVal onAccepted As Action(Of FilePickerResult) = Nothing,
                                  Optional ByVal onCancelled As Action = Nothing) As DRAVOLIOFloatHandle
        Dim request As DRAVOLIOFloatRequest = DRAVOLIOFilePickerFloatRequestBuilder.PickDrive(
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

        Return ShowRequest(request)
    End Function

    ''' <summary>
    ''' Same flow as ShowPickFolder; this method has no allowMultiSelect parameter either.
    ''' </summary>
    Friend Function ShowPickFolders(ByVal ownerKey As String,
                                    Optional ByVal title As String = "Select Folders",
                                    Optional ByVal initialPath As String = "",
                                    Optional ByVal showHidden As Boolean = False,
                                    Optional ByVal primaryButtonText As String = "",
                                    Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
                                    Optional ByVal footerText As String = "",
                                    Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                    Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
                                    Optional ByVal onAccepted As Action(Of FilePickerResult) = Nothing,
                                    Optional ByVal onCancelled As Action = Nothing) As DRAVOLIOFloatHandle
        Dim request As DRAVOLIOFloatRequest = DRAVOLIOFilePickerFloatRequestBuilder.PickFolders(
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

        Return ShowRequest(request)
    End Function

    ''' <summary>
    ''' allowMultiSelect defaults to True, matching PickFolderOrDrive.
    ''' </summary>
    Friend Function ShowPickFolderOrDrive(ByVal ownerKey As String,
                                          Optional ByVal title As String = "Select Targets",
                                          Optional ByVal initialPath As String = "",
                                          Optional ByVal showHidden As Boolean = False,
                                          Optional ByVal allowMultiSelect As Boolean = True,
                                          Optional ByVal primaryButtonText As String = "",
                                          Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
                                          Optional ByVal footerText As String = "",
                                          Optional ByVal onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                          Optional ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
                                          Optional ByVal onAccepted As Action(Of FilePickerResult) = Nothing,
                                          Optional ByVal onCancelled As Action = Nothing) As DRAVOLIOFloatHandle
        Dim request As DRAVOLIOFloatRequest = DRAVOLIOFilePickerFloatRequestBuilder.PickFolderOrDrive(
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

        Return ShowRequest(request)
    End Function

    ''' <summary>
    ''' Callers can also pass a request built elsewhere. The only check is for Nothing.
    ''' </summary>
    Friend Function ShowRequest(ByVal request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle
        If request Is Nothing Then Throw New ArgumentNullException(NameOf(request))
        ' An exception from Show is not caught, so it reaches the caller and no redraw is
        ' requested. Only the invalidate step that follows is guarded.
        Dim handle As DRAVOLIOFloatHandle = _rootHost.FloatRuntimeCore.Show(request)
        RequestInvalidate()
        Return handle
    End Function

    ''' <summary>
    ''' Returns a callback that runs on every close. onClosed always runs first with the raw args.
    ''' After that, at most one of onAccepted or onCancelled runs, depending on whether an accepted
    ''' FilePickerResult can be pulled out of the args.
    ''' </summary>
    Private Shared Function ComposeFilePickerClosedCallback(
        ByVal onClosed As Action(Of DRAVOLIOFloatClosedEventArgs),
        ByVal onAccepted As Action(Of FilePickerResult),
        ByVal onCancelled As Action) As Action(Of DRAVOLIOFloatClosedEventArgs)

        ' Returning Nothing rather than an empty lambda lets the builder see that no close
        ' handling was asked for.
        If onClosed Is Nothing AndAlso onAccepted Is Nothing AndAlso onCancelled Is Nothing Then Return Nothing

        Return Sub(args As DRAVOLIOFloatClosedEventArgs)
                   ' onClosed runs before the accepted/cancelled split, so it sees every close,
                   ' including accepted ones.
                   If onClosed IsNot Nothing Then onClosed(args)

                   Dim result As FilePickerResult = TryGetAcceptedFilePickerResult(args)
                   ' If the result is accepted but onAccepted is Nothing, nothing more runs;
                   ' onCancelled is not called as a fallback.
                   If result IsNot Nothing Then
                       If onAccepted IsNot Nothing Then onAccepted(result)
                   ElseIf onCancelled IsNot Nothing Then
                       onCancelled()
                   End If
               End Sub
    End Function

    ''' <summary>
    ''' Returns a result only when both the float and the picker agree: args.WasAccepted must be
    ''' True, args.Result.Value must be a FilePickerResult, and that result's Accepted must be True.
    ''' Every other case, including Nothing at any step, gives Nothing.
    ''' </summary>
    Private Shared Function TryGetAcceptedFilePickerResult(ByVal args As DRAVOLIOFloatClosedEventArgs) As FilePickerResult
        If args Is Nothing Then Return Nothing
        If Not args.WasAccepted Then Return Nothing
        If args.Result Is Nothing OrElse args.Result.Value Is Nothing Then Return Nothing

        ' TryCast rather than CType, so a value of another type gives Nothing instead of an
        ' exception thrown inside the close callback.
        Dim result As FilePickerResult = TryCast(args.Result.Value, FilePickerResult)
        If result Is Nothing Then Return Nothing
        If Not result.Accepted Then Return Nothing

        Return result
    End Function

    ''' <summary>
    ''' Trims the key and maps Nothing, empty or whitespace-only keys to one fixed key shared by all
    ''' such callers. For example, "  main " becomes "main", and "   " becomes
    ''' "DRAVOLIO.FilePicker.Service".
    ''' </summary>
    Private Shared Function NormalizeOwnerKey(ByVal ownerKey As String) As String
        Dim normalized As String = If(ownerKey, String.Empty).Trim()
        If normalized.Length = 0 Then Return "DRAVOLIO.FilePicker.Service"
        Return normalized
    End Function

    ''' <summary>
    ''' Reads the surface viewport in pixels from the root host and converts it to logical units
    ''' with the host's own PxToLogical, so the result is in the same units as BoundsLogical.
    ''' </summary>
    Friend Function GetDefaultAvailableBoundsLogical() As SkiaSharp.SKRect
        Return _rootHost.PxToLogical(_rootHost.GetSurfaceViewportPx(0.0F))
    End Function

    Private Sub ApplyDefaultBounds(ByVal picker As JalriRex.Components.DRAVOLIOFilePickerControl)
        If picker Is Nothing Then Exit Sub

        Dim bounds As SkiaSharp.SKRect = GetDefaultAvailableBoundsLogical()
        ' The bounds are applied only when the viewport is not empty and is more than 1 logical
        ' unit in both width and height. For example, a 0.5 by 400 viewport leaves the picker's
        ' bounds unchanged.
        If bounds.IsEmpty OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Exit Sub

        picker.BoundsLogical = bounds
    End Sub

    ''' <summary>
    ''' Both Create and ShowRequest call this last. Catching here means a failed redraw request
    ''' never undoes or hides a picker or handle that was already made. The exception goes to
    ''' DRAVOLIOExceptionSilencer.Swallow, tagged "RequestInvalidate".
    ''' </summary>
    Private Sub RequestInvalidate()
        Try
            _rootHost.RequestInvalidate()
        Catch ex As Exception
            JalriRex.Diagnostics.DRAVOLIOExceptionSilencer.Swallow(ex, Nothing, "RequestInvalidate")
        End Try
    End Sub
End Class

End Namespace
