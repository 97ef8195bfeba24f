Option Strict On
Option Explicit On

Imports ZenleNor.Components
Imports ZenleNor.FileSystem
Imports ZenleNor.FloatRuntime

Namespace ZenleNor.Application
    ''' <summary>
    ''' Window-level facade over DRAVOLIOFilePickerService. It has two groups of members. The Friend
    ''' Pick/Open/Save methods return the service's control directly. The Show methods open a panel
    ''' and report back through callbacks. As in the file explorer facade, each public Show method
    ''' throws on a rejected show, and its Friend ...Ex twin returns the status result instead.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowFilePicker
        ''' <summary>
        ''' Every Show call that omits ownerKey passes this key, so CloseByOwner with it reaches all
        ''' of them. It is a different string from the file explorer's default key.
        ''' </summary>
        Private Const DefaultOwnerKey As String = "DRAVOLIO.FilePicker.Service"

        ''' <summary>
        ''' Set once in the constructor and never reassigned. Every Pick, Show, IsOpen and Close
        ''' call therefore talks to the same service instance. The constructor's null check means no
        ''' member here has to test the field before using it.
        ''' </summary>
        Private ReadOnly _service As DRAVOLIOFilePickerService

        ''' <summary>
        ''' Friend visibility keeps construction inside this assembly, so code outside it cannot
        ''' bind the facade to a service of its own choosing.
        ''' </summary>
        Friend Sub New(service As DRAVOLIOFilePickerService)
            ' Failing here turns a missing service into an immediate ArgumentNullException at
            ' construction. Without it, the failure would surface later as a
            ' NullReferenceException on the first Pick or Show call.
            If service Is Nothing Then Throw New ArgumentNullException(NameOf(service))
            _service = service
        End Sub

        ''' <summary>
        ''' The Obsolete attribute has its error flag set to True, so referencing this property is a
        ''' compile error rather than a warning.
        ''' </summary>
        <Obsolete("AdvancedService is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Services.FilePicker intent-level methods for new SDK code.", True)>
        Friend ReadOnly Property AdvancedService As DRAVOLIOFilePickerService
            Get
                ' Hands out the very instance the facade wraps. Anything done through it skips the
                ' callback adaptation in ToApplicationOpenedCallback and
                ' ToApplicationClosedCallback. It also skips the status-to-exception step in
                ' ToCompatibilitySurfaceHandle.
                Return _service
            End Get
        End Property

        ''' <summary>
        ''' Returns the service's control unchanged. No handle, rejection check or callback wrapping
        ''' is applied here, unlike the Show methods.
        ''' </summary>
        Friend Function Create(options As DRAVOLIOFilePickerOptions) As DRAVOLIOFilePickerControl
            ' options is forwarded without a null check, so the caller gets whatever the service
            ' does with Nothing. This facade adds no validation of its own before the call.
            Return _service.Create(options)
        End Function

        ''' <summary>
        ''' Uses the same defaults as ShowOpenFile. footerText comes before primaryButtonText here,
        ''' but SaveFile uses the opposite order, so positional callers must check each signature.
        ''' </summary>
        Friend Function OpenFile(Optional title As String = "Open File",
                                 Optional initialPath As String = "",
                                 Optional filter As String = "*.*",
                                 Optional showHidden As Boolean = False,
                                 Optional allowMultiSelect As Boolean = False,
                                 Optional footerText As String = "",
                                 Optional primaryButtonText As String = "") As DRAVOLIOFilePickerControl
            ' Arguments go across in the service's order, which matches this signature. title,
            ' initialPath, filter, footerText and primaryButtonText are all String, so Option
            ' Strict will not flag a swapped pair. A parameter inserted here must be added to this
            ' call at the same position, or later values shift into the wrong slots.
            Return _service.OpenFile(title, initialPath, filter, showHidden, allowMultiSelect, footerText, primaryButtonText)
        End Function

        ''' <summary>
        ''' confirmOverwrite defaults to True. primaryButtonText comes before footerText here, the
        ''' reverse of OpenFile.
        ''' </summary>
        Friend Function SaveFile(Optional title As String = "Save File",
                                 Optional initialPath As String = "",
                                 Optional filter As String = "*.*",
                                 Optional fileName As String = "",
                                 Optional confirmOverwrite As Boolean = True,
                                 Optional showHidden As Boolean = False,
                                 Optional primaryButtonText As String = "",
                                 Optional footerText As String = "") As DRAVOLIOFilePickerControl
            ' Six of these parameters are String, so reordering any two of them still compiles.
            ' For SaveFile(fileName:="a.txt"), the service receives title "Save File", filter
            ' "*.*", fileName "a.txt", confirmOverwrite True and showHidden False.
            Return _service.SaveFile(title, initialPath, filter, fileName, confirmOverwrite, showHidden, primaryButtonText, footerText)
        End Function

        ''' <summary>
        ''' Only acceptCurrentPathWhenNoSelection distinguishes this from a plain folder browse. The
        ''' flag is passed to the service unchanged, and there is no multi-select parameter.
        ''' </summary>
        Friend Function PickFolder(Optional title As String = "Select Folder",
                                   Optional initialPath As String = "",
                                   Optional showHidden As Boolean = False,
                                   Optional primaryButtonText As String = "",
                                   Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                   Optional footerText As String = "") As DRAVOLIOFilePickerControl
            ' No filter argument exists here, unlike OpenFile and SaveFile. The six values go
            ' across in the service's own order, with acceptCurrentPathWhenNoSelection fifth.
            Return _service.PickFolder(title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText)
        End Function

        ''' <summary>
        ''' targetKinds is required and forwarded unchanged. Every other parameter keeps the same
        ''' defaults as ShowPickTargets.
        ''' </summary>
        Friend Function PickTargets(targetKinds As DRAVOLIOFileSystemSelectionKinds,
                                    Optional title As String = "Select Targets",
                                    Optional initialPath As String = "",
                                    Optional showHidden As Boolean = False,
                                    Optional allowMultiSelect As Boolean = False,
                                    Optional primaryButtonText As String = "",
                                    Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                    Optional footerText As String = "") As DRAVOLIOFilePickerControl
            ' This is the only Pick method with a required argument, so targetKinds leads the
            ' list. It is handed over untouched, and the service alone decides what each value
            ' means.
            Return _service.PickTargets(targetKinds, title, initialPath, showHidden, allowMultiSelect, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText)
        End Function

        ''' <summary>
        ''' There is no acceptCurrentPathWhenNoSelection parameter here, unlike the folder pickers.
        ''' </summary>
        Friend Function PickDrive(Optional title As String = "Select Drive",
                                  Optional initialPath As String = "",
                                  Optional showHidden As Boolean = False,
                                  Optional allowMultiSelect As Boolean = False,
                                  Optional primaryButtonText As String = "",
                                  Optional footerText As String = "") As DRAVOLIOFilePickerControl
            ' Six values cross to the service here, with no filter and no
            ' acceptCurrentPathWhenNoSelection. allowMultiSelect reaches the service as False
            ' unless the caller sets it.
            Return _service.PickDrive(title, initialPath, showHidden, allowMultiSelect, primaryButtonText, footerText)
        End Function

        ''' <summary>
        ''' There is no allowMultiSelect parameter. Whatever plural selection the name implies is
        ''' left to the service.
        ''' </summary>
        Friend Function PickFolders(Optional title As String = "Select Folders",
                                    Optional initialPath As String = "",
                                    Optional showHidden As Boolean = False,
                                    Optional primaryButtonText As String = "",
                                    Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                    Optional footerText As String = "") As DRAVOLIOFilePickerControl
            ' The argument shape is the same as PickFolder. The only differences are the service
            ' method called and the default title "Select Folders".
            Return _service.PickFolders(title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText)
        End Function

        ''' <summary>
        ''' allowMultiSelect defaults to True here, the only picker where it does. Keep this default
        ''' in step with ShowPickFolderOrDrive.
        ''' </summary>
        Friend Function PickFolderOrDrive(Optional title As String = "Select Targets",
                                          Optional initialPath As String = "",
                                          Optional showHidden As Boolean = False,
                                          Optional allowMultiSelect As Boolean = True,
                                          Optional primaryButtonText As String = "",
                                          Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                          Optional footerText As String = "") As DRAVOLIOFilePickerControl
            ' Called with no arguments, this sends title "Select Targets" and allowMultiSelect
            ' True to the service. Passing allowMultiSelect:=False explicitly is the only way to
            ' send False through this method.
            Return _service.PickFolderOrDrive(title, initialPath, showHidden, allowMultiSelect, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText)
        End Function

        ''' <summary>
        ''' Public form of ShowOpenFileEx. The parameter list and defaults must match it exactly,
        ''' because every argument is forwarded by position.
        ''' </summary>
        Public Function ShowOpenFile(Optional ownerKey As String = DefaultOwnerKey,
                                     Optional title As String = "Open File",
                                     Optional initialPath As String = "",
                                     Optional filter As String = "*.*",
                                     Optional showHidden As Boolean = False,
                                     Optional allowMultiSelect As Boolean = False,
                                     Optional footerText As String = "",
                                     Optional primaryButtonText As String = "",
                                     Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                     Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
                                     Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
                                     Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceHandle
            ' ShowOpenFileEx does the real work and returns a status result, and
            ' ToCompatibilitySurfaceHandle converts it to the public contract. For ShowOpenFile()
            ' with no arguments, the service sees ownerKey "DRAVOLIO.FilePicker.Service", title
            ' "Open File", filter "*.*" and all four callbacks as Nothing.
            Return ToCompatibilitySurfaceHandle(ShowOpenFileEx(ownerKey, title, initialPath, filter, showHidden, allowMultiSelect, footerText, primaryButtonText, onOpened, onClosed, onAccepted, onCancelled))
        End Function

        ''' <summary>
        ''' Friend callers that must react to a rejected show without catching an exception use this
        ''' form and read the result themselves. Passing ownerKey:=Nothing explicitly forwards
        ''' Nothing, not DefaultOwnerKey. Visual Basic only substitutes an optional parameter's
        ''' default when the argument is omitted.
        ''' </summary>
        Friend Function ShowOpenFileEx(Optional ownerKey As String = DefaultOwnerKey,
                                       Optional title As String = "Open File",
                                       Optional initialPath As String = "",
                                       Optional filter As String = "*.*",
                                       Optional showHidden As Boolean = False,
                                       Optional allowMultiSelect As Boolean = False,
                                       Optional footerText As String = "",
                                       Optional primaryButtonText As String = "",
                                       Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                       Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
                                       Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
                                       Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            ' onAccepted is passed through unwrapped because it already takes DRAVOLIOFilePickerResult.
            ' The closed callback gets no value converter, so onClosed sees the closed value
            ' exactly as the service reports it.
            Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(_service.ShowOpenFileEx(
                ownerKey,
                title,
                initialPath,
                filter,
                showHidden,
                allowMultiSelect,
                footerText,
                primaryButtonText,
                ToApplicationOpenedCallback(onOpened),
                ToApplicationClosedCallback(onClosed),
                onAccepted,
                onCancelled))
        End Function

        ''' <summary>
        ''' Public form of ShowSaveFileEx, forwarded by position. primaryButtonText precedes
        ''' footerText here, the reverse of ShowOpenFile.
        ''' </summary>
        Public Function ShowSaveFile(Optional ownerKey As String = DefaultOwnerKey,
                                     Optional title As String = "Save File",
                                     Optional initialPath As String = "",
                                     Optional filter As String = "*.*",
                                     Optional fileName As String = "",
                                     Optional confirmOverwrite As Boolean = True,
                                     Optional showHidden As Boolean = False,
                                     Optional primaryButtonText As String = "",
                                     Optional footerText As String = "",
                                     Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                     Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
                                     Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
                                     Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceHandle
            ' Thirteen arguments are forwarded by position. primaryButtonText and footerText are
            ' both String, so swapping them in this call would compile under Option Strict and put
            ' the button text in the footer.
            Return ToCompatibilitySurfaceHandle(ShowSaveFileEx(ownerKey, title, initialPath, filter, fileName, confirmOverwrite, showHidden, primaryButtonText, footerText, onOpened, onClosed, onAccepted, onCancelled))
        End Function

        ''' <summary>
        ''' Returns the object built by FromFloatShowResult instead of a handle, so a rejected show
        ''' reaches the caller as data rather than an exception. confirmOverwrite defaults to True
        ''' here, as in SaveFile and ShowSaveFile.
        ''' </summary>
        Friend Function ShowSaveFileEx(Optional ownerKey As String = DefaultOwnerKey,
                                       Optional title As String = "Save File",
                                       Optional initialPath As String = "",
                                       Optional filter As String = "*.*",
                                       Optional fileName As String = "",
                                       Optional confirmOverwrite As Boolean = True,
                                       Optional showHidden As Boolean = False,
                                       Optional primaryButtonText As String = "",
                                       Optional footerText As String = "",
                                       Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                       Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
                                       Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
                                       Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            ' As in ShowOpenFileEx, onAccepted goes through unwrapped and the closed value is not
            ' converted.
            Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(_service.ShowSaveFileEx(
                ownerKey,
                title,
                initialPath,
                filter,
                fileName,
                confirmOverwrite,
                showHidden,
                primaryButtonText,
                footerText,
                ToApplicationOpenedCallback(onOpened),
                ToApplicationClosedCallback(onClosed),
                onAccepted,
                onCancelled))
        End Function

        ''' <summary>
        ''' Public form of ShowPickFolderEx. The parameter list and defaults must stay identical,
        ''' because arguments are forwarded by position.
        ''' </summary>
        Public Function ShowPickFolder(Optional ownerKey As String = DefaultOwnerKey,
                                       Optional title As String = "Select Folder",
                                       Optional initialPath As String = "",
                                       Optional showHidden As Boolean = False,
                                       Optional primaryButtonText As String = "",
                                       Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                       Optional footerText As String = "",
                                       Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                       Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
                                       Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
                                       Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceHandle
            ' For ShowPickFolder(onAccepted:=AddressOf OnPicked), the service receives the default
            ' key, title "Select Folder", acceptCurrentPathWhenNoSelection False and the
            ' onAccepted delegate itself. onOpened and onClosed arrive at the service as Nothing,
            ' because both conversion helpers return Nothing for a null input.
            Return ToCompatibilitySurfaceHandle(ShowPickFolderEx(ownerKey, title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText, onOpened, onClosed, onAccepted, onCancelled))
        End Function

        ''' <summary>
        ''' This Ex form has no filter or multi-select parameter either, so the service's folder
        ''' call gets eleven values.
        ''' </summary>
        Friend Function ShowPickFolderEx(Optional ownerKey As String = DefaultOwnerKey,
                                         Optional title As String = "Select Folder",
                                         Optional initialPath As String = "",
                                         Optional showHidden As Boolean = False,
                                         Optional primaryButtonText As String = "",
                                         Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                         Optional footerText As String = "",
                                         Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                         Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
                                         Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
                                         Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            ' The two conversion helpers run here, once per show, and each builds a new wrapper
            ' delegate. The wrappers themselves run only if and when the service invokes them.
            Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(_service.ShowPickFolderEx(
                ownerKey,
                title,
                initialPath,
                showHidden,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText,
                ToApplicationOpenedCallback(onOpened),
                ToApplicationClosedCallback(onClosed),
                onAccepted,
                onCancelled))
        End Function

        ''' <summary>
        ''' ownerKey has no default here. targetKinds is required, and Visual Basic only allows
        ''' optional parameters after all required ones.
        ''' </summary>
        Public Function ShowPickTargets(ownerKey As String,
                                        targetKinds As DRAVOLIOFileSystemSelectionKinds,
                                        Optional title As String = "Select Targets",
                                        Optional initialPath As String = "",
                                        Optional showHidden As Boolean = False,
                                        Optional allowMultiSelect As Boolean = False,
                                        Optional primaryButtonText As String = "",
                                        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                        Optional footerText As String = "",
                                        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
                                        Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
                                        Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceHandle
            ' Because ownerKey has no default, the panel is grouped under whatever key the caller
            ' passes. CloseByOwner with the default key reaches it only if the caller passed that
            ' same string.
            Return ToCompatibilitySurfaceHandle(ShowPickTargetsEx(ownerKey, targetKinds, title, initialPath, showHidden, allowMultiSelect, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText, onOpened, onClosed, onAccepted, onCancelled))
        End Function

        ''' <summary>
        ''' This must mirror ShowPickTargets exactly, including the required ownerKey. Only the
        ''' return type differs.
        ''' </summary>
        Friend Function ShowPickTargetsEx(ownerKey As String,
                                          targetKinds As DRAVOLIOFileSystemSelectionKinds,
                                          Optional title As String = "Select Targets",
                                          Optional initialPath As String = "",
                                          Optional showHidden As Boolean = False,
                                          Optional allowMultiSelect As Boolean = False,
                                          Optional primaryButtonText As String = "",
                                          Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                          Optional footerText As String = "",
                                          Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                          Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
                                          Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
                                          Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            ' targetKinds is forwarded second, right after ownerKey, matching the order of the
            ' service's ShowPickTargetsEx. The rest follow the PickTargets order, then the four
            ' callbacks.
            Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(_service.ShowPickTargetsEx(
                ownerKey,
                targetKinds,
                title,
                initialPath,
                showHidden,
                allowMultiSelect,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText,
                ToApplicationOpenedCallback(onOpened),
                ToApplicationClosedCallback(onClosed),
                onAccepted,
                onCancelled))
        End Function

        ''' <summary>
        ''' Public form of ShowPickDriveEx, forwarded by position. It offers multi-select but not
        ''' acceptCurrentPathWhenNoSelection.
        ''' </summary>
        Public Function ShowPickDrive(Optional ownerKey As String = DefaultOwnerKey,
                                      Optional title As String = "Select Drive",
                                      Optional initialPath As String = "",
                                      Optional showHidden As Boolean = False,
                                      Optional allowMultiSelect As Boolean = False,
                                      Optional primaryButtonText As String = "",
                                      Optional footerText As String = "",
                                      Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                      Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
                                      Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
                                      Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceHandle
            ' Eleven arguments go to ShowPickDriveEx in the same order as this signature. A
            ' parameter added to one of the pair must be added to the other and to this call at
            ' the same position.
            Return ToCompatibilitySurfaceHandle(ShowPickDriveEx(ownerKey, title, initialPath, showHidden, allowMultiSelect, primaryButtonText, footerText, onOpened, onClosed, onAccepted, onCancelled))
        End Function

        ''' <summary>
        ''' Mirrors ShowPickDrive but returns the status result instead of a handle.
        ''' allowMultiSelect defaults to False here, unlike ShowPickFolderOrDriveEx.
        ''' </summary>
        Friend Function ShowPickDriveEx(Optional ownerKey As String = DefaultOwnerKey,
                                        Optional title As String = "Select Drive",
                                        Optional initialPath As String = "",
                                        Optional showHidden As Boolean = False,
                                        Optional allowMultiSelect As Boolean = False,
                                        Optional primaryButtonText As String = "",
                                        Optional footerText As String = "",
                                        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
                                        Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
                                        Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            ' onAccepted receives a DRAVOLIOFilePickerResult straight from the service. How many
            ' selected items it holds, and how, is decided by the service, not by this facade.
            Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(_service.ShowPickDriveEx(
                ownerKey,
                title,
                initialPath,
                showHidden,
                allowMultiSelect,
                primaryButtonText,
                footerText,
                ToApplicationOpenedCallback(onOpened),
                ToApplicationClosedCallback(onClosed),
                onAccepted,
                onCancelled))
        End Function

        ''' <summary>
        ''' Public form of ShowPickFoldersEx, forwarded by position. It has no allowMultiSelect
        ''' parameter.
        ''' </summary>
        Public Function ShowPickFolders(Optional ownerKey As String = DefaultOwnerKey,
                                        Optional title As String = "Select Folders",
                                        Optional initialPath As String = "",
                                        Optional showHidden As Boolean = False,
                                        Optional primaryButtonText As String = "",
                                        Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                        Optional footerText As String = "",
                                        Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                        Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
                                        Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
                                        Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceHandle
            ' The eleven arguments match ShowPickFoldersEx position for position, and title
            ' defaults to "Select Folders" in both.
            Return ToCompatibilitySurfaceHandle(ShowPickFoldersEx(ownerKey, title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText, onOpened, onClosed, onAccepted, onCancelled))
        End Function

        ''' <summary>
        ''' The signature is identical to ShowPickFolderEx apart from the title default. Only the
        ''' service method called below tells the two apart.
        ''' </summary>
        Friend Function ShowPickFoldersEx(Optional ownerKey As String = DefaultOwnerKey,
                                          Optional title As String = "Select Folders",
                                          Optional initialPath As String = "",
                                          Optional showHidden As Boolean = False,
                                          Optional primaryButtonText As String = "",
                                          Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                          Optional footerText As String = "",
                                          Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                          Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
                                          Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
                                          Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            ' As in the other Ex methods, FromFloatShowResult converts the service's result and
            ' nothing here inspects its status. Only the public wrapper turns Rejected into an
            ' exception.
            Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(_service.ShowPickFoldersEx(
                ownerKey,
                title,
                initialPath,
                showHidden,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText,
                ToApplicationOpenedCallback(onOpened),
                ToApplicationClosedCallback(onClosed),
                onAccepted,
                onCancelled))
        End Function

        ''' <summary>
        ''' allowMultiSelect defaults to True, the same as PickFolderOrDrive and
        ''' ShowPickFolderOrDriveEx. Changing one default without the others makes the entry points
        ''' behave differently.
        ''' </summary>
        Public Function ShowPickFolderOrDrive(Optional ownerKey As String = DefaultOwnerKey,
                                               Optional title As String = "Select Targets",
                                               Optional initialPath As String = "",
                                               Optional showHidden As Boolean = False,
                                               Optional allowMultiSelect As Boolean = True,
                                               Optional primaryButtonText As String = "",
                                               Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                               Optional footerText As String = "",
                                               Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                               Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
                                               Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
                                               Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceHandle
            ' ShowPickFolderOrDrive() with no arguments reaches the service with allowMultiSelect
            ' True, title "Select Targets" and the default owner key. Passing False explicitly is
            ' the only way to turn multi-select off.
            Return ToCompatibilitySurfaceHandle(ShowPickFolderOrDriveEx(ownerKey, title, initialPath, showHidden, allowMultiSelect, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText, onOpened, onClosed, onAccepted, onCancelled))
        End Function

        ''' <summary>
        ''' Its allowMultiSelect default of True must match ShowPickFolderOrDrive. That wrapper
        ''' always passes the value explicitly, so this default matters only to Friend callers that
        ''' invoke this method directly.
        ''' </summary>
        Friend Function ShowPickFolderOrDriveEx(Optional ownerKey As String = DefaultOwnerKey,
                                                Optional title As String = "Select Targets",
                                                Optional initialPath As String = "",
                                                Optional showHidden As Boolean = False,
                                                Optional allowMultiSelect As Boolean = True,
                                                Optional primaryButtonText As String = "",
                                                Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                                Optional footerText As String = "",
                                                Optional onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs) = Nothing,
                                                Optional onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs) = Nothing,
                                                Optional onAccepted As Action(Of DRAVOLIOFilePickerResult) = Nothing,
                                                Optional onCancelled As Action = Nothing) As DRAVOLIOApplicationSurfaceShowResult
            ' Twelve values go to the service, including both allowMultiSelect and
            ' acceptCurrentPathWhenNoSelection. Only this method and ShowPickTargetsEx carry those
            ' two flags together.
            Return DRAVOLIOApplicationSurfaceShowResult.FromFloatShowResult(_service.ShowPickFolderOrDriveEx(
                ownerKey,
                title,
                initialPath,
                showHidden,
                allowMultiSelect,
                primaryButtonText,
                acceptCurrentPathWhenNoSelection,
                footerText,
                ToApplicationOpenedCallback(onOpened),
                ToApplicationClosedCallback(onClosed),
                onAccepted,
                onCancelled))
        End Function

        ''' <summary>
        ''' Works with a handle from any public Show method, since it only reads FloatHandleCore and
        ''' asks the service. A rejected show never produces a handle through the public methods,
        ''' because they throw before returning one.
        ''' </summary>
        Public Function IsOpen(handle As DRAVOLIOApplicationSurfaceHandle) As Boolean
            ' A null handle reports not open instead of throwing.
            If handle Is Nothing Then Return False
            ' The answer comes from the service for the float handle inside the application
            ' handle. This facade keeps no open or closed state of its own; its only field is
            ' _service.
            Return _service.IsOpen(handle.FloatHandleCore)
        End Function

        ''' <summary>
        ''' Closes a single panel by its handle. When reason is omitted, Programmatic is used.
        ''' </summary>
        Public Sub Close(handle As DRAVOLIOApplicationSurfaceHandle,
                         Optional reason As DRAVOLIOApplicationCloseReason = DRAVOLIOApplicationCloseReason.Programmatic)
            ' A null handle makes Close a no-op.
            If handle Is Nothing Then Return
            ' The reason goes through DRAVOLIOApplicationSurfaceContractMapper, so the service
            ' only ever receives its own close-reason type. The handle is unwrapped through
            ' FloatHandleCore the same way as in IsOpen.
            _service.Close(handle.FloatHandleCore, DRAVOLIOApplicationSurfaceContractMapper.ToFloatCloseReason(reason))
        End Sub

        ''' <summary>
        ''' Closes by owner group instead of by handle. With the default key's value, it reaches
        ''' panels shown without an explicit key. Panels from ShowPickTargets are reached only if
        ''' the caller gave them that same key.
        ''' </summary>
        Public Sub CloseByOwner(ownerKey As String,
                                Optional reason As DRAVOLIOApplicationCloseReason = DRAVOLIOApplicationCloseReason.Programmatic)
            ' ownerKey is forwarded as given, with no null check at this layer.
            _service.CloseByOwner(ownerKey, DRAVOLIOApplicationSurfaceContractMapper.ToFloatCloseReason(reason))
        End Sub

        ''' <summary>
        ''' Returned exactly as the service reports it, with no conversion at this layer.
        ''' </summary>
        Friend Function GetDefaultAvailableBoundsLogical() As SkiaSharp.SKRect
            ' Each call asks the service again. Nothing is cached in the facade, so a change in
            ' the service's bounds shows up on the next call.
            Return _service.GetDefaultAvailableBoundsLogical()
        End Function

        ''' <summary>
        ''' Adapts an application-level opened callback to the Action(Of DRAVOLIOFloatHandle) the
        ''' service accepts. Every Show...Ex method runs it on onOpened before calling the service.
        ''' </summary>
        Private Shared Function ToApplicationOpenedCallback(onOpened As Action(Of DRAVOLIOApplicationOpenedEventArgs)) As Action(Of DRAVOLIOFloatHandle)
            ' Returning Nothing instead of an empty lambda lets the service see that no opened
            ' callback was supplied at all.
            If onOpened Is Nothing Then Return Nothing
            ' The lambda captures onOpened, so the caller's delegate stays reachable as long as
            ' the service holds this wrapper.
            Return Sub(handle)
                       ' FromFloatHandle is called on each invocation, with the handle the service
                       ' passes at that moment. A panel opened twice through the same wrapper gets
                       ' args built from each handle.
                       Dim args = DRAVOLIOApplicationOpenedEventArgs.FromFloatHandle(handle)
                       ' If the float handle cannot be mapped to event args, the caller's callback
                       ' is skipped rather than called with Nothing.
                       If args IsNot Nothing Then onOpened(args)
                   End Sub
        End Function

        ''' <summary>
        ''' Mirrors ToApplicationOpenedCallback for the closed notification. Unlike that helper, it
        ''' does not check the converted args for Nothing before calling onClosed.
        ''' </summary>
        Private Shared Function ToApplicationClosedCallback(onClosed As Action(Of DRAVOLIOApplicationClosedEventArgs)) As Action(Of DRAVOLIOFloatClosedEventArgs)
            ' A null callback stays Nothing, so the service receives no callback instead of a
            ' wrapper.
            If onClosed Is Nothing Then Return Nothing
            ' Each closed notification is converted through
            ' DRAVOLIOApplicationClosedEventArgs.FromFloatEventArgs. onClosed receives that return
            ' value directly, even if it is Nothing.
            Return Sub(args)
                       ' The converter is Nothing because picker results are already application
                       ' types. This differs from the file explorer facade, which converts its
                       ' float results.
                       onClosed(DRAVOLIOApplicationClosedEventArgs.FromFloatEventArgs(args, Nothing))
                   End Sub
        End Function

        ''' <summary>
        ''' Bridges the Ex status result to the public handle-or-throw contract. All seven public
        ''' Show methods pass their Ex result through here.
        ''' </summary>
        Private Shared Function ToCompatibilitySurfaceHandle(result As DRAVOLIOApplicationSurfaceShowResult) As DRAVOLIOApplicationSurfaceHandle
            ' A null show result yields a null handle, not an exception.
            If result Is Nothing Then Return Nothing
            ' Only Rejected throws, and every other status returns result.Handle as is. The
            ' message appends result.Reason to "Application surface show rejected: ".
            If result.Status = DRAVOLIOApplicationSurfaceShowStatus.Rejected Then
                ' This is the only exception the helper raises. A caller catching it can tell a
                ' rejection apart only by exception type and message, because the result object
                ' itself is not attached to the exception.
                Throw New InvalidOperationException("Application surface show rejected: " & result.Reason)
            End If
            ' The handle is not checked for Nothing. If FromFloatShowResult produced a
            ' non-rejected result with no handle, the public Show call returns Nothing instead of
            ' throwing.
            Return result.Handle
        End Function
    End Class
End Namespace
