' Builds floating popup requests for a file picker's context menus: one menu for a clicked entry
' and one for empty space in the current folder. Each public entry point fills a fresh dropdown
' menu builder, setting each command's enabled state from live disk and clipboard checks. It then
' hands the builder to a shared packaging step that validates the anchor, theme context and
' viewport and wraps everything in a DRAVOLIOFloatRequest. A chosen command comes back as a string
' id through a caller callback. File system failures are swallowed and read as "not available",
' and no state is kept between calls.
Imports SkiaSharp
Imports ZenleNor.Components.DropDownMenu
Imports ZenleNor.Diagnostics
Imports ZenleNor.FileSystem
Imports ZenleNor.Host
Imports ZenleNor.Theming
Imports System.IO

Namespace ZenleNor.FloatRuntime
''' <summary>
''' Holds only shared members; the private constructor below stops anyone from creating an instance.
''' </summary>
Friend NotInheritable Class DRAVOLIOFilePickerContextMenuFloatRequestBuilder

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Throws only for a null rootHost and returns Nothing for a null entry. The wrapped callback
    ''' captures the entry, so each command id reaches the caller paired with the entry that was
    ''' right-clicked. A null onCommand turns selection into a no-op through the null-conditional
    ''' call.
    ''' </summary>
    Friend Shared Function CreateItemRequest(
                                            rootHost As DRAVOLIOSkiaRootHost,
                                            ownerKey As String,
                                            entry As FileSystemEntry,
                                            anchorRectPx As SKRect,
                                            Optional parentHandle As DRAVOLIOFloatHandle = Nothing,
                                            Optional onCommand As Action(Of String, FileSystemEntry) = Nothing,
                                            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
        If rootHost Is Nothing Then
            Throw New ArgumentNullException(NameOf(rootHost))
        End If
        If entry Is Nothing Then
            Return Nothing
        End If

        ' A new builder per call keeps item menus from inheriting commands left over from an
        ' earlier request.
        Dim builder = DRAVOLIODropDownMenuBuilder.Create()
        BuildItemMenu(builder, entry)
        Return CreateMenuRequest(
            rootHost,
            ownerKey,
            anchorRectPx,
            parentHandle,
            builder,
            Sub(commandId) onCommand?.Invoke(commandId, entry),
            onClosed)
    End Function

    ''' <summary>
    ''' currentFolderPath may be null or blank; it only decides whether Paste is enabled and never
    ''' causes a throw.
    ''' </summary>
    Friend Shared Function CreateBackgroundRequest(
                                                  rootHost As DRAVOLIOSkiaRootHost,
                                                  ownerKey As String,
                                                  currentFolderPath As String,
                                                  anchorRectPx As SKRect,
                                                  Optional parentHandle As DRAVOLIOFloatHandle = Nothing,
                                                  Optional onCommand As Action(Of String) = Nothing,
                                                  Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
        If rootHost Is Nothing Then
            Throw New ArgumentNullException(NameOf(rootHost))
        End If

        Dim builder = DRAVOLIODropDownMenuBuilder.Create()
        BuildBackgroundMenu(builder, currentFolderPath)
        Return CreateMenuRequest(
            rootHost,
            ownerKey,
            anchorRectPx,
            parentHandle,
            builder,
            Sub(commandId) onCommand?.Invoke(commandId),
            onClosed)
    End Function

    ''' <summary>
    ''' Only a null rootHost or a blank ownerKey throws. An unusable anchor, a missing theme
    ''' context, a degenerate viewport or an empty model all yield Nothing, so callers must treat
    ''' Nothing as "show no menu". The builder check runs before the key check, so a null builder
    ''' with a blank key returns Nothing instead of throwing.
    ''' </summary>
    Private Shared Function CreateMenuRequest(
                                             rootHost As DRAVOLIOSkiaRootHost,
                                             ownerKey As String,
                                             anchorRectPx As SKRect,
                                             parentHandle As DRAVOLIOFloatHandle,
                                             builder As DRAVOLIODropDownMenuBuilder,
                                             executeCommand As Action(Of String),
                                             onClosed As Action(Of DRAVOLIOFloatClosedEventArgs)) As DRAVOLIOFloatRequest
        If rootHost Is Nothing Then
            Throw New ArgumentNullException(NameOf(rootHost))
        End If
        If builder Is Nothing Then
            Return Nothing
        End If

        If String.IsNullOrWhiteSpace(ownerKey) Then
            Throw New ArgumentException(
                "FilePicker context menu requires a non-empty ownerKey.",
                NameOf(ownerKey))
        End If
        ' A zero-size anchor, such as a 1x1 rect from a bare click point, is rejected here before
        ' any theme or viewport work is done.
        If Not IsUsableRect(anchorRectPx) Then
            Return Nothing
        End If

        Dim context = ResolveContext(rootHost)
        If context Is Nothing Then
            Return Nothing
        End If

        ' The viewport is used as both the available and the initial bounds, so the menu is laid
        ' out against the whole surface.
        Dim bounds = rootHost.GetSurfaceViewportPx(0.0F)
        If Not IsUsableRect(bounds) Then
            Return Nothing
        End If

        ' The model is built only after every cheap check has passed, so a rejected request never
        ' builds a model.
        Dim model = builder.Build()
        If model Is Nothing OrElse model.IsEmpty Then
            Return Nothing
        End If

        ' Trimming makes " list " and "list" the same owner, which matters for the
        ' CloseSameOwnerThenShow policy set below.
        Dim normalizedOwnerKey = ownerKey.Trim()
        ' The content receives the context resolved now and a function that re-resolves it from
        ' rootHost, so it can fetch a fresh context later. The command wrapper repeats the
        ' null-conditional call, so a null executeCommand is tolerated here as well.
        Dim content = New DropDownMenuFloatContent(
            context,
            model,
            anchorRectPx,
            Sub(commandId) executeCommand?.Invoke(commandId),
            Function() ResolveContext(rootHost))

        ' Every file picker context menu shares one FloatKey. CloseSameOwnerThenShow closes an
        ' open menu from the same owner before showing the new one, and the shield is off, so
        ' nothing blocks the content behind the menu.
        Dim request As New DRAVOLIOFloatRequest With {
            .FloatKey = "DRAVOLIO.ContextMenu",
            .OwnerKey = normalizedOwnerKey,
            .Content = content,
            .RequestedSlot = DRAVOLIOFloatSlot.Popup,
            .RequestedLayer = ResolveMenuLayer(parentHandle),
            .RequestedPresentation = CreateMenuPresentation(),
            .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
            .Shield = DRAVOLIOFloatShieldOptions.None,
            .AnchorRectPx = anchorRectPx,
            .AvailableBoundsPx = bounds,
            .InitialBoundsPx = bounds,
            .OnClosed = onClosed
        }

        ' With a parent, the menu is scoped to that float. Without one, it is scoped to the owner
        ' key.
        If parentHandle IsNot Nothing Then
            request.ParentHandle = parentHandle
            request.RequestedScope = DRAVOLIOFloatScope.ParentFloat
        Else
            request.RequestedScope = DRAVOLIOFloatScope.Owner
        End If

        Return request
    End Function

    ''' <summary>
    ''' Open is always added and always enabled. Folders get the full set of commands, and drives
    ''' get no Cut, Copy, Rename or Delete. For any other entry type, commands that would be
    ''' disabled are left out instead of shown greyed.
    ''' </summary>
    Private Shared Sub BuildItemMenu(
                                    builder As DRAVOLIODropDownMenuBuilder,
                                    entry As FileSystemEntry)
        If builder Is Nothing Then
            Throw New ArgumentNullException(NameOf(builder))
        End If
        If entry Is Nothing Then
            Return
        End If

        ' Open in Windows, Copy and Properties all require the path to exist on disk. Copy path
        ' needs only a non-blank FullPath, so the path of a vanished item can still be copied.
        ' Each of these flags runs its own existence check.
        Dim openInWindowsAllowed = CanOpenInWindows(entry)
        Dim canCopyPath = ResolveEntryPath(entry).Length > 0
        Dim canCopy = ResolveExistingPhysicalPath(entry).Length > 0
        Dim canModify = CanModifyPhysicalEntry(entry)
        Dim canShowProperties = ResolveExistingPhysicalPath(entry).Length > 0

        builder.AddAction("Open", "filePicker.open", Nothing, True, "Enter", DRAVOLIODropDownMenuItemIntent.Default)

        Select Case entry.EntryType
            ' Cut, Rename and Delete share canModify, so for a drive root folder all three are
            ' disabled together.
            Case FileSystemEntryType.SystemFolder,
                 FileSystemEntryType.CustomFolder
                builder.AddAction(
                    "Open in Windows",
                    "filePicker.openInWindows",
                    Nothing,
                    openInWindowsAllowed,
                    "",
                    DRAVOLIODropDownMenuItemIntent.Default)
                builder.AddSeparator()
                builder.AddAction(
                    "Cut",
                    "filePicker.cut",
                    Nothing,
                    canModify,
                    "Ctrl+X",
                    DRAVOLIODropDownMenuItemIntent.Default)
                builder.AddAction(
                    "Copy",
                    "filePicker.copy",
                    Nothing,
                    canCopy,
                    "Ctrl+C",
                    DRAVOLIODropDownMenuItemIntent.Default)
                builder.AddAction(
                    "Copy path",
                    "filePicker.copyPath",
                    Nothing,
                    canCopyPath,
                    "",
                    DRAVOLIODropDownMenuItemIntent.Default)
                builder.AddSeparator()
                builder.AddAction(
                    "Rename",
                    "filePicker.rename",
                    Nothing,
                    canModify,
                    "F2",
                    DRAVOLIODropDownMenuItemIntent.Default)
                builder.AddDangerAction(
                    "Delete",
                    "filePicker.delete",
                    Nothing,
                    canModify,
                    "Del")
                builder.AddSeparator()
                builder.AddAction(
                    "Properties",
                    "filePicker.properties",
                    Nothing,
                    canShowProperties,
                    "",
                    DRAVOLIODropDownMenuItemIntent.Default)

            ' Drives only offer commands that do not change the entry itself.
            Case FileSystemEntryType.Drive
                builder.AddAction(
                    "Open in Windows",
                    "filePicker.openInWindows",
                    Nothing,
                    openInWindowsAllowed,
                    "",
                    DRAVOLIODropDownMenuItemIntent.Default)
                builder.AddSeparator()
                builder.AddAction(
                    "Copy path",
                    "filePicker.copyPath",
                    Nothing,
                    canCopyPath,
                    "",
                    DRAVOLIODropDownMenuItemIntent.Default)
                builder.AddSeparator()
                builder.AddAction(
                    "Properties",
                    "filePicker.properties",
                    Nothing,
                    canShowProperties,
                    "",
                    DRAVOLIODropDownMenuItemIntent.Default)

            ' Each separator is added only together with the item after it, so no separator
            ' dangles. Example: a file whose FullPath is set but no longer exists gives
            ' openInWindowsAllowed False, canCopyPath True and canShowProperties False, which
            ' yields Open, a separator, then Copy path.
            Case Else
                If openInWindowsAllowed Then
                    builder.AddAction(
                        "Open in Windows",
                        "filePicker.openInWindows",
                        Nothing,
                        True,
                        "",
                        DRAVOLIODropDownMenuItemIntent.Default)
                End If
                If canCopyPath Then
                    builder.AddSeparator()
                    builder.AddAction(
                        "Copy path",
                        "filePicker.copyPath",
                        Nothing,
                        True,
                        "",
                        DRAVOLIODropDownMenuItemIntent.Default)
                End If
                If canShowProperties Then
                    builder.AddSeparator()
                    builder.AddAction(
                        "Properties",
                        "filePicker.properties",
                        Nothing,
                        True,
                        "",
                        DRAVOLIODropDownMenuItemIntent.Default)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Paste depends on the folder and the clipboard, while Refresh is always enabled.
    ''' </summary>
    Private Shared Sub BuildBackgroundMenu(
                                          builder As DRAVOLIODropDownMenuBuilder,
                                          currentFolderPath As String)
        If builder Is Nothing Then
            Throw New ArgumentNullException(NameOf(builder))
        End If

        Dim canPaste = CanPasteIntoFolder(currentFolderPath)
        builder.AddAction(
            "Paste",
            "filePicker.paste",
            Nothing,
            canPaste,
            "Ctrl+V",
            DRAVOLIODropDownMenuItemIntent.Default)
        builder.AddSeparator()
        builder.AddAction("Refresh", "filePicker.refresh", Nothing, True, "F5", DRAVOLIODropDownMenuItemIntent.Default)
    End Sub

    ''' <summary>
    ''' Returns False for a null or blank path, a missing directory, or any exception, which is
    ''' routed to the silencer instead of being raised. The clipboard is checked only after the
    ''' folder is confirmed to exist.
    ''' </summary>
    Private Shared Function CanPasteIntoFolder(folderPath As String) As Boolean
        Dim normalizedFolder = If(folderPath, String.Empty).Trim()
        If normalizedFolder.Length <= 0 Then
            Return False
        End If
        Try
            If Not Directory.Exists(normalizedFolder) Then
                Return False
            End If

            Return Clipboard.ContainsFileDropList()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, "CanPasteIntoFolder")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reduces to whether the entry's trimmed path exists as a file or a directory.
    ''' </summary>
    Private Shared Function CanOpenInWindows(entry As FileSystemEntry) As Boolean
        If entry Is Nothing Then
            Return False
        End If

        Return ResolveExistingPhysicalPath(entry).Length > 0
    End Function

    ''' <summary>
    ''' Only the two folder types can be modified, and only when they exist on disk and are not a
    ''' volume root. Example: "C:\" has root "C:\", and both trim to "C:", so the result is False.
    ''' "C:\Users\" trims to "C:\Users", which differs from "C:", so the result is True. The
    ''' comparison ignores case.
    ''' </summary>
    Private Shared Function CanModifyPhysicalEntry(entry As FileSystemEntry) As Boolean
        If entry Is Nothing Then
            Return False
        End If

        Select Case entry.EntryType
            Case FileSystemEntryType.SystemFolder,
                 FileSystemEntryType.CustomFolder
                Dim physicalPath = ResolveExistingPhysicalPath(entry)
                If physicalPath.Length <= 0 Then
                    Return False
                End If

                Try
                    Dim root = Path.GetPathRoot(physicalPath)
                    ' Trailing backslashes are trimmed from both sides, so "D:\" and a root
                    ' reported as "D:\" compare as "D:" on each side.
                    Dim normalizedPath = physicalPath.TrimEnd("\"c)
                    Dim normalizedRoot = If(root, String.Empty).TrimEnd("\"c)
                    If normalizedRoot.Length > 0 AndAlso
                       String.Equals(normalizedPath, normalizedRoot, StringComparison.OrdinalIgnoreCase) Then
                        Return False
                    End If

                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, "CanModifyPhysicalEntry")
                    Return False
                End Try

                Return True

            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Returns the trimmed path only when it names an existing file or directory. A blank path, a
    ''' missing target or an exception during the check all give String.Empty, and callers test
    ''' Length &gt; 0.
    ''' </summary>
    Private Shared Function ResolveExistingPhysicalPath(entry As FileSystemEntry) As String
        Dim path = ResolveEntryPath(entry)
        If path.Length <= 0 Then
            Return String.Empty
        End If

        Try
            If File.Exists(path) OrElse
               Directory.Exists(path) Then
                Return path
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, "ResolveExistingPhysicalPath")
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' A null entry or a null FullPath both become String.Empty, so callers can check Length
    ''' without a null check.
    ''' </summary>
    Private Shared Function ResolveEntryPath(entry As FileSystemEntry) As String
        If entry Is Nothing Then
            Return String.Empty
        End If

        Return If(entry.FullPath, String.Empty).Trim()
    End Function

    Private Shared Function ResolveMenuLayer(parentHandle As DRAVOLIOFloatHandle) As DRAVOLIOFloatLayerLevel
        ' A top-level menu, with no parent, always sits at the Interactive layer.
        If parentHandle Is Nothing Then
            Return DRAVOLIOFloatLayerLevel.Interactive
        End If

        ' A parent at Interactive or lower gets Interactive. A parent above Interactive passes its
        ' own layer on to the menu.
        Return If(parentHandle.Layer > DRAVOLIOFloatLayerLevel.Interactive,
                  parentHandle.Layer,
                  DRAVOLIOFloatLayerLevel.Interactive)
    End Function

    ''' <summary>
    ''' Every menu built here uses the shared anchored context-menu presentation profile.
    ''' </summary>
    Private Shared Function CreateMenuPresentation() As DRAVOLIOFloatPresentation
        Return DRAVOLIOFloatPresentationProfiles.AnchoredContextMenu()
    End Function

    ''' <summary>
    ''' Returns Nothing for a null host or when the lookup throws. The exception is silenced, and
    ''' CreateMenuRequest then drops the request.
    ''' </summary>
    Private Shared Function ResolveContext(rootHost As DRAVOLIOSkiaRootHost) As JalriRexContext
        If rootHost Is Nothing Then
            Return Nothing
        End If

        Try
            Return rootHost.ThemeHostCore.TryGetContext()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, "ResolveContext")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Both sides must be strictly greater than one pixel: a width of 1.0 fails, while 1.5 passes.
    ''' </summary>
    Private Shared Function IsUsableRect(rect As SKRect) As Boolean
        Return Not rect.IsEmpty AndAlso
               rect.Width > 1.0F AndAlso
               rect.Height > 1.0F
    End Function

End Class
End Namespace
