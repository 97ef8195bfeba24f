Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports JalriRex.Components
Imports JalriRex.FileSystem
Imports JalriRex.Host
Imports JalriRex.Theming

Namespace JalriRex.FloatRuntime

    ''' <summary>
    ''' Creates DRAVOLIOFloatRequest instances for file picker surfaces.
    '''
    ''' This builder only creates a DRAVOLIOFloatRequest.
    ''' The picker result is bridged through the Float session.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFilePickerFloatRequestBuilder

        ''' <summary>
        ''' Used as the FloatKey of every picker request, whatever the picker mode.
        ''' </summary>
        Private Const DefaultOwnerKeyPrefix As String = "DRAVOLIO.FilePicker"

        ''' <summary>
        ''' The private constructor stops instances from being created, since every member is Shared
        ''' and the class is used only through its static factory methods.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Throws on a null rootHost or a blank ownerKey, and stores the key trimmed. The picker is
        ''' built from FilePickerOptions.SafeClone(options), not from the caller's instance. Omitted
        ''' bounds give a zero rect, which is not usable, so the request falls back to centred
        ''' default bounds.
        ''' </summary>
        Friend Shared Function CreateRequest(rootHost As DRAVOLIOSkiaRootHost,
                                             options As FilePickerOptions,
                                             ownerKey As String,
                                             Optional initialBoundsPx As SKRect = Nothing,
                                             Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                             Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                             Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                             Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            ' rootHost is checked first because it supplies the theme host, the invalidation
            ' callback and the viewport that the rest of the method reads.
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            ' IsNullOrWhiteSpace rejects Nothing, "" and strings made only of whitespace, so the
            ' Trim applied when the request is filled in can never give an empty OwnerKey.
            If String.IsNullOrWhiteSpace(ownerKey) Then
                Throw New ArgumentException("FilePicker Float requires a non-empty ownerKey.", NameOf(ownerKey))
            End If

            ' Text input is later enabled from this object's mode, so it must be the same object
            ' the picker receives.
            Dim safeOptions As FilePickerOptions = FilePickerOptions.SafeClone(options)
            ' The picker is built before the content and handed safeOptions, so the picker and the
            ' text-input decision further down read the same mode.
            Dim picker As New DRAVOLIOFilePickerControl(safeOptions)
            ' The content gets the root host's theme and a delegate to that same host's
            ' RequestInvalidate, so repaint requests from inside the Float go back to the host
            ' that built the request.
            Dim content As New DRAVOLIOFloatControlsContent("DRAVOLIOFilePickerFloatContent", rootHost.ThemeHostCore, AddressOf rootHost.RequestInvalidate)

            ' The picker is added as a child before any input flags are set or events wired; the
            ' wiring only reads content.Session and does not depend on this order.
            content.Add(picker)
            ' Pointer and keyboard input are accepted in every picker mode; only text input below
            ' depends on the mode.
            content.AcceptsPointerInput = True
            content.AcceptsKeyboardInput = True
            ' Text input is accepted only in SaveFile mode, where a file name can be typed.
            content.AcceptsTextInput = (safeOptions.Mode = FilePickerMode.SaveFile)
            ' Escape closes the Float; this is the keyboard route to dismissal, since outside
            ' clicks are set not to close it.
            content.CloseOnEscape = True
            ' Outside clicks do not close the picker but are still swallowed, so the UI underneath
            ' ignores them while the picker is open.
            content.CloseOnOutsidePointer = False
            content.SwallowOutsidePointer = True

            ' The handlers read content.Session when an event fires, not now. Events raised before
            ' a session is attached do nothing.
            WirePickerToSession(picker, content)

            ' FloatKey is the same constant for every mode, so requests differ by OwnerKey.
            ' Because the key is trimmed, " main " and "main" count as the same owner, which
            ' matters under the default CloseSameOwnerThenShow policy. A Nothing shield becomes
            ' DRAVOLIOFloatShieldOptions.None, and the two callbacks are passed through unchanged,
            ' even when they are Nothing.
            Dim request As New DRAVOLIOFloatRequest() With {
                .FloatKey = DefaultOwnerKeyPrefix,
                .OwnerKey = ownerKey.Trim(),
                .Content = content,
                .ShowPolicy = showPolicy,
                .Shield = If(shield, DRAVOLIOFloatShieldOptions.None),
                .OnOpened = onOpened,
                .OnClosed = onClosed
            }

            ' The viewport is read once, when the request is built.
            Dim layoutViewport As SKRect = rootHost.GetSurfaceViewportPx(0.0F)
            ' An unusable viewport leaves AvailableBoundsPx at whatever default the request has;
            ' it is not set to an empty rect.
            If IsUsableRect(layoutViewport) Then
                request.AvailableBoundsPx = layoutViewport
            End If

            ' Explicit bounds win. The centred fallback is SKRect.Empty when the viewport is
            ' unusable.
            If IsUsableRect(initialBoundsPx) Then
                request.InitialBoundsPx = initialBoundsPx
            Else
                ' The same viewport that set AvailableBoundsPx is passed here. When it is usable,
                ' the centred rect keeps at least a 12 px margin, so the default bounds always fit
                ' inside AvailableBoundsPx.
                request.InitialBoundsPx = CreateDefaultCenteredBoundsPx(layoutViewport)
            End If

            ' The request is only returned. Showing it, and applying ShowPolicy and Shield, is
            ' left to whoever receives it.
            Return request
        End Function

        ''' <summary>
        ''' Every convenience wrapper passes no bounds (centred default), CloseSameOwnerThenShow and
        ''' no shield.
        ''' </summary>
        Friend Shared Function OpenFile(rootHost As DRAVOLIOSkiaRootHost,
                                        ownerKey As String,
                                        Optional title As String = "Open File",
                                        Optional initialPath As String = "",
                                        Optional filter As String = "*.*",
                                        Optional showHidden As Boolean = False,
                                        Optional allowMultiSelect As Boolean = False,
                                        Optional footerText As String = "",
                                        Optional primaryButtonText As String = "",
                                        Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                        Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            ' Nothing for initialBoundsPx becomes a default SKRect with all edges at zero.
            ' IsUsableRect rejects it, so the centred default is used. Text input stays off unless
            ' the options from FilePickerOptions.OpenFile carry FilePickerMode.SaveFile.
            Return CreateRequest(rootHost,
                                 FilePickerOptions.OpenFile(title, initialPath, filter, showHidden, allowMultiSelect, footerText, primaryButtonText),
                                 ownerKey,
                                 Nothing,
                                 DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                 DRAVOLIOFloatShieldOptions.None,
                                 onOpened,
                                 onClosed)
        End Function

        ''' <summary>
        ''' Unlike OpenFile, primaryButtonText comes before footerText here, so positional callers
        ''' must mind the order.
        ''' </summary>
        Friend Shared Function SaveFile(rootHost As DRAVOLIOSkiaRootHost,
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
                                        Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            ' This is the only wrapper that takes fileName and confirmOverwrite. CreateRequest
            ' enables text input only if the options this factory returns carry
            ' FilePickerMode.SaveFile.
            Return CreateRequest(rootHost,
                                 FilePickerOptions.SaveFile(title, initialPath, filter, fileName, confirmOverwrite, showHidden, primaryButtonText, footerText),
                                 ownerKey,
                                 Nothing,
                                 DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                 DRAVOLIOFloatShieldOptions.None,
                                 onOpened,
                                 onClosed)
        End Function

        ''' <summary>
        ''' Takes the same parameters in the same order as PickFolders. Only the default title and
        ''' the options factory differ. There is no filter and no allowMultiSelect parameter.
        ''' </summary>
        Friend Shared Function PickFolder(rootHost As DRAVOLIOSkiaRootHost,
                                          ownerKey As String,
                                          Optional title As String = "Select Folder",
                                          Optional initialPath As String = "",
                                          Optional showHidden As Boolean = False,
                                          Optional primaryButtonText As String = "",
                                          Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                          Optional footerText As String = "",
                                          Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                          Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            Return CreateRequest(rootHost,
                                 FilePickerOptions.FolderPicker(title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText),
                                 ownerKey,
                                 Nothing,
                                 DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                 DRAVOLIOFloatShieldOptions.None,
                                 onOpened,
                                 onClosed)
        End Function

        ''' <summary>
        ''' targetKinds is the only required parameter after ownerKey in any wrapper. It sits third,
        ''' before title, so positional callers cannot reuse the argument order of the other Pick
        ''' methods.
        ''' </summary>
        Friend Shared Function PickTargets(rootHost As DRAVOLIOSkiaRootHost,
                                           ownerKey As String,
                                           targetKinds As FileSystemSelectionKinds,
                                           Optional title As String = "Select Targets",
                                           Optional initialPath As String = "",
                                           Optional showHidden As Boolean = False,
                                           Optional allowMultiSelect As Boolean = False,
                                           Optional primaryButtonText As String = "",
                                           Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                           Optional footerText As String = "",
                                           Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                           Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            ' targetKinds is passed first to FilePickerOptions.TargetsPicker, ahead of title,
            ' unlike the order of this method's own parameters.
            Return CreateRequest(rootHost,
                                 FilePickerOptions.TargetsPicker(targetKinds, title, initialPath, showHidden, allowMultiSelect, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText),
                                 ownerKey,
                                 Nothing,
                                 DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                 DRAVOLIOFloatShieldOptions.None,
                                 onOpened,
                                 onClosed)
        End Function

        ''' <summary>
        ''' Unlike the folder and target pickers, this wrapper has no
        ''' acceptCurrentPathWhenNoSelection parameter, so FilePickerOptions.DrivePicker never
        ''' receives that setting from here.
        ''' </summary>
        Friend Shared Function PickDrive(rootHost As DRAVOLIOSkiaRootHost,
                                         ownerKey As String,
                                         Optional title As String = "Select Drive",
                                         Optional initialPath As String = "",
                                         Optional showHidden As Boolean = False,
                                         Optional allowMultiSelect As Boolean = False,
                                         Optional primaryButtonText As String = "",
                                         Optional footerText As String = "",
                                         Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                         Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            Return CreateRequest(rootHost,
                                 FilePickerOptions.DrivePicker(title, initialPath, showHidden, allowMultiSelect, primaryButtonText, footerText),
                                 ownerKey,
                                 Nothing,
                                 DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                 DRAVOLIOFloatShieldOptions.None,
                                 onOpened,
                                 onClosed)
        End Function

        ''' <summary>
        ''' Has no allowMultiSelect parameter. Multi-selection, if any, comes from what
        ''' FilePickerOptions.MultiFolderPicker sets.
        ''' </summary>
        Friend Shared Function PickFolders(rootHost As DRAVOLIOSkiaRootHost,
                                           ownerKey As String,
                                           Optional title As String = "Select Folders",
                                           Optional initialPath As String = "",
                                           Optional showHidden As Boolean = False,
                                           Optional primaryButtonText As String = "",
                                           Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                           Optional footerText As String = "",
                                           Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                           Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            Return CreateRequest(rootHost,
                                 FilePickerOptions.MultiFolderPicker(title, initialPath, showHidden, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText),
                                 ownerKey,
                                 Nothing,
                                 DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                 DRAVOLIOFloatShieldOptions.None,
                                 onOpened,
                                 onClosed)
        End Function

        ''' <summary>
        ''' allowMultiSelect defaults to True here, unlike PickTargets and PickDrive.
        ''' </summary>
        Friend Shared Function PickFolderOrDrive(rootHost As DRAVOLIOSkiaRootHost,
                                                 ownerKey As String,
                                                 Optional title As String = "Select Targets",
                                                 Optional initialPath As String = "",
                                                 Optional showHidden As Boolean = False,
                                                 Optional allowMultiSelect As Boolean = True,
                                                 Optional primaryButtonText As String = "",
                                                 Optional acceptCurrentPathWhenNoSelection As Boolean = False,
                                                 Optional footerText As String = "",
                                                 Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                                 Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            ' The default title "Select Targets" is the same as PickTargets, so callers that leave
            ' title out cannot tell the two dialogs apart by title.
            Return CreateRequest(rootHost,
                                 FilePickerOptions.FolderAndDrivePicker(title, initialPath, showHidden, allowMultiSelect, primaryButtonText, acceptCurrentPathWhenNoSelection, footerText),
                                 ownerKey,
                                 Nothing,
                                 DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                 DRAVOLIOFloatShieldOptions.None,
                                 onOpened,
                                 onClosed)
        End Function

        ''' <summary>
        ''' The handlers are lambdas that capture content, so the picker's event lists keep a
        ''' reference to content for as long as the picker holds them. Neither handler touches the
        ''' picker after wiring.
        ''' </summary>
        Private Shared Sub WirePickerToSession(picker As DRAVOLIOFilePickerControl, content As DRAVOLIOFloatControlsContent)
            ' CreateRequest always passes freshly built, non-null objects, so these checks only
            ' matter for other callers within this class.
            If picker Is Nothing Then Throw New ArgumentNullException(NameOf(picker))
            If content Is Nothing Then Throw New ArgumentNullException(NameOf(content))

            ' An acceptance with no result is ignored, and the Float stays open.
            AddHandler picker.Accepted, Sub(sender As Object, e As FilePickerResultEventArgs)
                                            ' The sender is not used. The result object is taken
                                            ' only from the event arguments.
                                            If e Is Nothing OrElse e.Result Is Nothing Then Return

                                            ' Session is read once into a local, so the null check
                                            ' and the Accept call use the same instance even if
                                            ' the property changes between them.
                                            Dim session As IMASFloatSession = content.Session
                                            If session IsNot Nothing Then
                                                ' e.Result is handed to the session as is. Any
                                                ' closing or result delivery that follows is up to
                                                ' the session.
                                                session.Accept(e.Result)
                                            End If
                                        End Sub

            ' A picker cancel is forwarded as a session cancel, not an accept.
            AddHandler picker.Cancelled, Sub(sender As Object, e As EventArgs)
                                             ' The EventArgs are not read, so a Cancelled event
                                             ' raised with Nothing for e is still forwarded.
                                             Dim session As IMASFloatSession = content.Session
                                             If session IsNot Nothing Then
                                                 session.Cancel()
                                             End If
                                         End Sub
        End Sub

        ''' <summary>
        ''' Width is 34 % of the viewport clamped to 440–560 px, and height is 82 % clamped to
        ''' 560–780 px. The size is then capped to leave a 12 px margin on each side and centred.
        ''' Example: a 1920×1080 viewport gives 560×780 at left 680, top 150. A 400×500 viewport
        ''' gives 376×476 at left 12, top 12.
        ''' </summary>
        Private Shared Function CreateDefaultCenteredBoundsPx(availableBoundsPx As SKRect) As SKRect
            ' SKRect.Empty is returned instead of throwing, so CreateRequest always gets a value
            ' to store in InitialBoundsPx.
            If Not IsUsableRect(availableBoundsPx) Then Return SKRect.Empty

            ' Max runs before Min, so the 440 floor applies first and the 560 cap last. A 1000 px
            ' wide viewport gives 340, which is raised to 440.
            Dim width As Single = Math.Min(560.0F, Math.Max(440.0F, availableBoundsPx.Width * 0.34F))
            ' Same clamp for height. A 600 px tall viewport gives 492, which is raised to 560.
            Dim height As Single = Math.Min(780.0F, Math.Max(560.0F, availableBoundsPx.Height * 0.82F))

            ' The floor of 1 keeps the size positive when the viewport is 25 px or smaller.
            Dim maxWidth As Single = Math.Max(1.0F, availableBoundsPx.Width - 24.0F)
            ' These caps run after the floors and override them. For a 1000×600 viewport, width
            ' 440 fits under 976 and height 560 fits under 576, so the size stays 440×560, placed
            ' at left 280, top 20.
            Dim maxHeight As Single = Math.Max(1.0F, availableBoundsPx.Height - 24.0F)
            ' A viewport only slightly taller or wider than 1 px still passes IsUsableRect. The
            ' floor of 1 then keeps the centred rect inside it rather than larger.
            If width > maxWidth Then width = maxWidth
            If height > maxHeight Then height = maxHeight

            ' The viewport's own Left and Top are added, so a viewport not at the origin is
            ' centred within itself. For (100,50)–(1100,650), the 440×560 size lands at left 380,
            ' top 70.
            Dim left As Single = availableBoundsPx.Left + (availableBoundsPx.Width - width) / 2.0F
            Dim top As Single = availableBoundsPx.Top + (availableBoundsPx.Height - height) / 2.0F
            ' SKRect's four-argument constructor takes left, top, right and bottom, so the size is
            ' turned into edges by adding it to left and top.
            Return New SKRect(left, top, left + width, top + height)
        End Function

        ''' <summary>
        ''' Stricter than the view mode builder's check: it also rejects NaN or infinite edges.
        ''' </summary>
        Private Shared Function IsUsableRect(rect As SKRect) As Boolean
            ' Width and Height are Right minus Left and Bottom minus Top, so a rect with swapped
            ' edges has a negative size and fails here, as does a rect exactly 1 px wide or tall.
            ' A NaN edge already fails the size tests, since NaN > 1 is false. An infinite Right
            ' with a finite Left gives an infinite width that passes the size test, so only the
            ' IsInfinity checks reject it.
            Return Not rect.IsEmpty AndAlso rect.Width > 1.0F AndAlso rect.Height > 1.0F AndAlso
                   Not Single.IsNaN(rect.Left) AndAlso Not Single.IsNaN(rect.Top) AndAlso
                   Not Single.IsNaN(rect.Right) AndAlso Not Single.IsNaN(rect.Bottom) AndAlso
                   Not Single.IsInfinity(rect.Left) AndAlso Not Single.IsInfinity(rect.Top) AndAlso
                   Not Single.IsInfinity(rect.Right) AndAlso Not Single.IsInfinity(rect.Bottom)
        End Function

    End Class

End Namespace
