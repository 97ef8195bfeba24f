Imports System
Imports SkiaSharp

Imports JalriRex.Components
Imports JalriRex.FileSystem
Imports JalriRex.FloatRuntime

Namespace JalriRex.Application

    ''' <summary>
    ''' Thin pass-through to DRAVOLIOFilePickerService. The methods without an owner key return a
    ''' DRAVOLIOFilePickerControl. The Show variants require an owner key, take callbacks and return a
    ''' float handle instead. Unlike the explorer wrapper, there is no default owner key here.
    ''' Nothing is checked or defaulted beyond the optional parameter values.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationWindowFilePicker

        ''' <summary>
        ''' The only state in this class. It is set once by the constructor and never replaced.
        ''' Every public member either forwards to it or returns it, so one wrapper always drives
        ''' the same service instance. The wrapper neither creates nor disposes that instance;
        ''' whoever supplied it keeps that responsibility.
        ''' </summary>
        Private ReadOnly _service As DRAVOLIOFilePickerService

        ''' <summary>
        ''' Being Friend, the constructor can be called only from inside this assembly, so outside
        ''' code obtains the wrapper rather than building one. The wrapper stores the given service
        ''' as is and keeps no other state of its own.
        ''' </summary>
        Friend Sub New(ByVal service As DRAVOLIOFilePickerService)
            ' The null check runs here, at construction, so a missing service fails at once
            ' instead of on the first picker call. Because of it, no method below needs its own
            ' null test before calling into _service.
            If service Is Nothing Then
                ' NameOf keeps the reported parameter name in step with the constructor's
                ' signature if the parameter is ever renamed.
                Throw New ArgumentNullException(NameOf(service))
            End If

            ' The field is ReadOnly and assigned only here. Holding the reference therefore means
            ' every later call reaches the instance that passed the null check above.
            _service = service
        End Sub

        ''' <summary>
        ''' Options reach the service as given, including Nothing.
        ''' </summary>
        Public Function Create(ByVal options As FilePickerOptions) As DRAVOLIOFilePickerControl
            ' No defaults are filled in and nothing is copied or inspected on the way. Whatever
            ' control instance the service hands back is returned directly to the caller.
            Return _service.Create(options)
        End Function

        ''' <summary>
        ''' Unlike the other pickers, footerText comes before primaryButtonText here and in
        ''' ShowOpenFile. Copying a positional argument list between methods will swap the two
        ''' texts; named arguments avoid that.
        ''' </summary>
        Public Function OpenFile(Optional ByVal title As String = "Open File",
                                 Optional ByVal initialPath As String = "",
                                 Optional ByVal filter As String = "*.*",
                                 Optional ByVal showHidden As Boolean = False,
                                 Optional ByVal allowMultiSelect As Boolean = False,
                                 Optional ByVal footerText As String = "",
                                 Optional ByVal primaryButtonText As String = "") As DRAVOLIOFilePickerControl

            ' Arguments are passed positionally, so they must line up with the service method's
            ' parameter order. Several neighbours share a type: footerText and primaryButtonText
            ' are both String, and showHidden and allowMultiSelect are both Boolean. If either
            ' pair is transposed, the call still compiles and the wrong value reaches the service
            ' silently.
            Return _service.OpenFile(title,
                                     initialPath,
                                     filter,
                                     showHidden,
                                     allowMultiSelect,
                                     footerText,
                                     primaryButtonText)
        End Function

        ''' <summary>
        ''' confirmOverwrite defaults to True, so only an explicit False turns it off. The filter
        ''' defaults to "*.*", as in OpenFile.
        ''' </summary>
        Public Function SaveFile(Optional ByVal title As String = "Save File",
                                 Optional ByVal initialPath As String = "",
                                 Optional ByVal filter As String = "*.*",
                                 Optional ByVal fileName As String = "",
                                 Optional ByVal confirmOverwrite As Boolean = True,
                                 Optional ByVal showHidden As Boolean = False,
                                 Optional ByVal primaryButtonText As String = "",
                                 Optional ByVal footerText As String = "") As DRAVOLIOFilePickerControl

            ' Eight positional arguments follow. Here primaryButtonText precedes footerText, the
            ' reverse of OpenFile. Optional parameter defaults in Visual Basic are stored in
            ' metadata and inserted by the calling code when compiled. Changing a default such as
            ' confirmOverwrite therefore affects an already-built caller only after that caller is
            ' rebuilt.
            Return _service.SaveFile(title,
                                     initialPath,
                                     filter,
                                     fileName,
                                     confirmOverwrite,
                                     showHidden,
                                     primaryButtonText,
                                     footerText)
        End Function

        ''' <summary>
        ''' PickFolder and PickFolders take no allowMultiSelect parameter, so this wrapper does not
        ''' set whether several folders may be chosen.
        ''' </summary>
        Public Function PickFolder(Optional ByVal title As String = "Select Folder",
                                   Optional ByVal initialPath As String = "",
                                   Optional ByVal showHidden As Boolean = False,
                                   Optional ByVal primaryButtonText As String = "",
                                   Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
                                   Optional ByVal footerText As String = "") As DRAVOLIOFilePickerControl

            ' Six arguments are forwarded in declaration order. The two Booleans, showHidden and
            ' acceptCurrentPathWhenNoSelection, are separated only by primaryButtonText. Moving
            ' one Boolean into the other's slot would still type-check, so compare this list
            ' against the service signature whenever either side changes.
            Return _service.PickFolder(title,
                                       initialPath,
                                       showHidden,
                                       primaryButtonText,
                                       acceptCurrentPathWhenNoSelection,
                                       footerText)
        End Function

        ''' <summary>
        ''' targetKinds is required and comes first, ahead of the title.
        ''' </summary>
        Public Function PickTargets(ByVal targetKinds As FileSystemSelectionKinds,
                                    Optional ByVal title As String = "Select Targets",
                                    Optional ByVal initialPath As String = "",
                                    Optional ByVal showHidden As Boolean = False,
                                    Optional ByVal allowMultiSelect As Boolean = False,
                                    Optional ByVal primaryButtonText As String = "",
                                    Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
                                    Optional ByVal footerText As String = "") As DRAVOLIOFilePickerControl

            ' targetKinds is forwarded unchecked. Visual Basic does not range-check enum values,
            ' so a value outside the declared members, including a raw cast integer, reaches the
            ' service exactly as given. Any validation of the kinds has to happen beyond this
            ' wrapper.
            Return _service.PickTargets(targetKinds,
                                        title,
                                        initialPath,
                                        showHidden,
                                        allowMultiSelect,
                                        primaryButtonText,
                                        acceptCurrentPathWhenNoSelection,
                                        footerText)
        End Function

        ''' <summary>
        ''' Takes allowMultiSelect but, unlike the folder pickers, has no
        ''' acceptCurrentPathWhenNoSelection.
        ''' </summary>
        Public Function PickDrive(Optional ByVal title As String = "Select Drive",
                                  Optional ByVal initialPath As String = "",
                                  Optional ByVal showHidden As Boolean = False,
                                  Optional ByVal allowMultiSelect As Boolean = False,
                                  Optional ByVal primaryButtonText As String = "",
                                  Optional ByVal footerText As String = "") As DRAVOLIOFilePickerControl

            ' Unlike PickFolder, allowMultiSelect sits fourth here, directly after showHidden. A
            ' positional call written against the folder pickers would place its values in
            ' different meanings. For example, a Boolean intended as
            ' acceptCurrentPathWhenNoSelection would be read as allowMultiSelect in this position.
            Return _service.PickDrive(title,
                                      initialPath,
                                      showHidden,
                                      allowMultiSelect,
                                      primaryButtonText,
                                      footerText)
        End Function

        ''' <summary>
        ''' Parameters, order and defaults match PickFolder exactly except for the default title,
        ''' "Select Folders". The two methods differ only in which service method receives the
        ''' arguments. A positional call can therefore move between them unchanged.
        ''' </summary>
        Public Function PickFolders(Optional ByVal title As String = "Select Folders",
                                    Optional ByVal initialPath As String = "",
                                    Optional ByVal showHidden As Boolean = False,
                                    Optional ByVal primaryButtonText As String = "",
                                    Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
                                    Optional ByVal footerText As String = "") As DRAVOLIOFilePickerControl

            ' The argument list is identical to the one PickFolder passes. This keeps the two
            ' folder calls interchangeable at the service boundary, apart from the method invoked.
            Return _service.PickFolders(title,
                                        initialPath,
                                        showHidden,
                                        primaryButtonText,
                                        acceptCurrentPathWhenNoSelection,
                                        footerText)
        End Function

        ''' <summary>
        ''' The only picker whose allowMultiSelect defaults to True. Its default title is the same
        ''' as PickTargets.
        ''' </summary>
        Public Function PickFolderOrDrive(Optional ByVal title As String = "Select Targets",
                                          Optional ByVal initialPath As String = "",
                                          Optional ByVal showHidden As Boolean = False,
                                          Optional ByVal allowMultiSelect As Boolean = True,
                                          Optional ByVal primaryButtonText As String = "",
                                          Optional ByVal acceptCurrentPathWhenNoSelection As Boolean = False,
                                          Optional ByVal footerText As String = "") As DRAVOLIOFilePickerControl

            ' With no arguments, the call forwards ("Select Targets", "", False, True, "", False,
            ' ""). The fourth value, True, is the multi-select default that sets this method
            ' apart. A caller who copies a PickFolder-style positional list and stops before
            ' allowMultiSelect still gets multi-select on.
            Return _service.PickFolderOrDrive(title,
                                              initialPath,
                                              showHidden,
                                              allowMultiSelect,
                                              primaryButtonText,
                                              acceptCurrentPathWhenNoSelection,
                                              footerText)
        End Function

        ''' <summary>
        ''' Same order as OpenFile, with the owner key first and the four callbacks appended;
        ''' footerText again comes before primaryButtonText. onAccepted receives the picker result,
        ''' while onClosed receives the raw close args.
        ''' </summary>
        Public Function ShowOpenFile(ByVal ownerKey As String,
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

            ' ownerKey is passed without a null or empty check, so Nothing or "" reaches the
            ' service as is. The four callbacks keep the same order in every Show variant:
            ' onOpened, onClosed, onAccepted, onCancelled. Each defaults to Nothing and is
            ' forwarded as Nothing, not replaced with an empty delegate. The returned
            ' DRAVOLIOFloatHandle is the service's own result.
            Return _service.ShowOpenFile(ownerKey,
                                         title,
                                         initialPath,
                                         filter,
                                         showHidden,
                                         allowMultiSelect,
                                         footerText,
                                         primaryButtonText,
                                         onOpened,
                                         onClosed,
                                         onAccepted,
                                         onCancelled)
        End Function

        ''' <summary>
        ''' Same order as SaveFile plus the owner key and callbacks. confirmOverwrite again defaults
        ''' to True.
        ''' </summary>
        Public Function ShowSaveFile(ByVal ownerKey As String,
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

            ' This is the longest forwarding list here, with thirteen arguments: the owner key,
            ' the eight SaveFile values in SaveFile's order, then the four callbacks. Unlike
            ' ShowOpenFile, primaryButtonText comes before footerText. These two Strings are the
            ' easiest pair to transpose unnoticed when editing one Show variant from another.
            Return _service.ShowSaveFile(ownerKey,
                                         title,
                                         initialPath,
                                         filter,
                                         fileName,
                                         confirmOverwrite,
                                         showHidden,
                                         primaryButtonText,
                                         footerText,
                                         onOpened,
                                         onClosed,
                                         onAccepted,
                                         onCancelled)
        End Function

        ''' <summary>
        ''' This is PickFolder's parameter list with the owner key in front and the four callbacks
        ''' behind. Defaults are copied, not shared. If PickFolder's defaults change, this method
        ''' keeps its own values until edited to match.
        ''' </summary>
        Public Function ShowPickFolder(ByVal ownerKey As String,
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

            ' The middle six arguments mirror PickFolder's forwarding call one for one. A reorder
            ' made in one of the two calls has to be repeated in the other to keep the pair
            ' consistent.
            Return _service.ShowPickFolder(ownerKey,
                                           title,
                                           initialPath,
                                           showHidden,
                                           primaryButtonText,
                                           acceptCurrentPathWhenNoSelection,
                                           footerText,
                                           onOpened,
                                           onClosed,
                                           onAccepted,
                                           onCancelled)
        End Function

        ''' <summary>
        ''' Both the owner key and targetKinds are required, in that order, before the optional
        ''' texts.
        ''' </summary>
        Public Function ShowPickTargets(ByVal ownerKey As String,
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

            ' Two required leading arguments means a positional caller must always supply both the
            ' owner key and the kinds before any text. As in PickTargets, the kinds enum and the
            ' owner key reach the service unvalidated.
            Return _service.ShowPickTargets(ownerKey,
                                            targetKinds,
                                            title,
                                            initialPath,
                                            showHidden,
                                            allowMultiSelect,
                                            primaryButtonText,
                                            acceptCurrentPathWhenNoSelection,
                                            footerText,
                                            onOpened,
                                            onClosed,
                                            onAccepted,
                                            onCancelled)
        End Function

        ''' <summary>
        ''' Like PickDrive, it has no acceptCurrentPathWhenNoSelection.
        ''' </summary>
        Public Function ShowPickDrive(ByVal ownerKey As String,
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

            ' allowMultiSelect again sits between showHidden and primaryButtonText, matching
            ' PickDrive rather than the folder variants. The callbacks follow footerText in the
            ' usual order.
            Return _service.ShowPickDrive(ownerKey,
                                          title,
                                          initialPath,
                                          showHidden,
                                          allowMultiSelect,
                                          primaryButtonText,
                                          footerText,
                                          onOpened,
                                          onClosed,
                                          onAccepted,
                                          onCancelled)
        End Function

        ''' <summary>
        ''' The signature is identical to ShowPickFolder except for the default title. Calls can
        ''' switch between the two without reordering arguments.
        ''' </summary>
        Public Function ShowPickFolders(ByVal ownerKey As String,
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

            ' The forwarded list matches ShowPickFolder's. Only the service method differs, so
            ' single and multiple folder selection is decided entirely on the service side.
            Return _service.ShowPickFolders(ownerKey,
                                            title,
                                            initialPath,
                                            showHidden,
                                            primaryButtonText,
                                            acceptCurrentPathWhenNoSelection,
                                            footerText,
                                            onOpened,
                                            onClosed,
                                            onAccepted,
                                            onCancelled)
        End Function

        ''' <summary>
        ''' allowMultiSelect defaults to True, matching PickFolderOrDrive.
        ''' </summary>
        Public Function ShowPickFolderOrDrive(ByVal ownerKey As String,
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

            ' A call that gives only an owner key forwards allowMultiSelect as True, along with
            ' Nothing for every callback. Passing onAccepted positionally requires filling all
            ' eight preceding values. Named arguments such as onAccepted:=... avoid writing out
            ' the defaults.
            Return _service.ShowPickFolderOrDrive(ownerKey,
                                                  title,
                                                  initialPath,
                                                  showHidden,
                                                  allowMultiSelect,
                                                  primaryButtonText,
                                                  acceptCurrentPathWhenNoSelection,
                                                  footerText,
                                                  onOpened,
                                                  onClosed,
                                                  onAccepted,
                                                  onCancelled)
        End Function

        ''' <summary>
        ''' Returns whatever the service reports, unchanged.
        ''' </summary>
        Public Function GetDefaultAvailableBoundsLogical() As SKRect
            ' SKRect is a SkiaSharp value type, so the caller receives its own copy of the
            ' rectangle. Changing its fields afterwards does not alter anything held by the
            ' service. Each call asks the service again, so the result can differ between calls if
            ' the service's answer does.
            Return _service.GetDefaultAvailableBoundsLogical()
        End Function

        ''' <summary>
        ''' Marked Obsolete, so any reference to the raw service raises a warning. Being Friend, it
        ''' is reachable only inside this assembly.
        ''' </summary>
        <Obsolete("AdvancedService is a internal advanced compatibility hook. Prefer DRAVOLIOApplicationWindow.Services.FilePicker intent-level methods for new SDK code.")>
        Friend ReadOnly Property AdvancedService As DRAVOLIOFilePickerService
            Get
                ' This returns the very instance given to the constructor, not a copy or a new
                ' wrapper. Anything done through it affects the same service that all the methods
                ' above forward to.
                Return _service
            End Get
        End Property

    End Class

End Namespace
