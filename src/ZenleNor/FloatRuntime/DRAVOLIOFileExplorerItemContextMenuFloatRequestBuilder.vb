' Turns a right-clicked FileExplorer item, or the current folder behind a blank-area click, into a
' Popup-slot Float request whose content is a drop-down menu. Both public entries fill a
' DRAVOLIODropDownMenuBuilder first and then hand it to CreateMenuRequest, which checks the
' anchor, theme context and viewport, builds the menu model and fills in the request. Each menu
' entry carries only a command id, and choosing one calls the caller's onCommand, so nothing here
' runs a command itself. Enabled and visible states are worked out once, while the menu is built,
' from live file, directory and clipboard checks.
Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Components
Imports ZenleNor.Components.DropDownMenu
Imports ZenleNor.Host
Imports ZenleNor.Icons
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.FloatRuntime
    ''' <summary>
    ''' Builds Task Float requests for FileExplorer item context menus.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFileExplorerItemContextMenuFloatRequestBuilder
        Private Sub New()
            ' 静态工具类，禁止实例化。
        End Sub

        ''' <summary>
        ''' Creates a menu request for the resolved FileExplorer item.
        ''' </summary>
        Friend Shared Function CreateRequest(
            rootHost As DRAVOLIOSkiaRootHost,
            ownerKey As String,
            item As DRAVOLIOFileExplorerItem,
            anchorRectPx As SKRect,
            Optional parentHandle As DRAVOLIOFloatHandle = Nothing,
            Optional onCommand As Action(Of String, DRAVOLIOFileExplorerItem) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            ' A missing host is a caller error and throws, but a missing item only means there is
            ' no menu, so the caller gets Nothing and shows nothing.
            If item Is Nothing Then
                Return Nothing
            End If

            Dim builder As DRAVOLIODropDownMenuBuilder = DRAVOLIODropDownMenuBuilder.Create()
            BuildItemMenu(builder, item)

            ' The lambda captures item, so the consumer gets the clicked item together with each
            ' command id. With no onCommand, choosing an entry closes the menu without any effect
            ' here.
            Return CreateMenuRequest(
                rootHost,
                ownerKey,
                anchorRectPx,
                parentHandle,
                builder,
                Sub(commandId As String)
                    If onCommand IsNot Nothing Then
                        onCommand(commandId, item)
                    End If
                End Sub,
                onClosed)
        End Function

        ''' <summary>
        ''' Creates a background-context menu request for the active FileExplorer surface.
        ''' </summary>
        Friend Shared Function CreateBackgroundRequest(
            rootHost As DRAVOLIOSkiaRootHost,
            ownerKey As String,
            currentFolder As DRAVOLIOFileExplorerItem,
            anchorRectPx As SKRect,
            Optional parentHandle As DRAVOLIOFloatHandle = Nothing,
            Optional onCommand As Action(Of String) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            ' currentFolder may be Nothing. BuildBackgroundMenu still adds its Paste entry, only
            ' disabled.
            Dim builder As DRAVOLIODropDownMenuBuilder = DRAVOLIODropDownMenuBuilder.Create()
            BuildBackgroundMenu(builder, currentFolder)
            ' The lambda drops the item argument because the background commands act on the
            ' current folder, which the consumer already holds.
            Return CreateMenuRequest(
                rootHost,
                ownerKey,
                anchorRectPx,
                parentHandle,
                builder,
                Sub(commandId As String)
                    If onCommand IsNot Nothing Then
                        onCommand(commandId)
                    End If
                End Sub,
                onClosed)
        End Function

        ''' <summary>
        ''' Creates the shared FileExplorer item/background context menu request.
        ''' Both entries only own menu construction and command dispatch; command
        ''' execution remains in the FileExplorer consumer.
        ''' </summary>
        Private Shared Function CreateMenuRequest(
            rootHost As DRAVOLIOSkiaRootHost,
            ownerKey As String,
            anchorRectPx As SKRect,
            parentHandle As DRAVOLIOFloatHandle,
            builder As DRAVOLIODropDownMenuBuilder,
            executeCommand As Action(Of String),
            onClosed As Action(Of DRAVOLIOFloatClosedEventArgs)) As DRAVOLIOFloatRequest
            ' Failures fall into two groups. A null host or a blank ownerKey throws, while a null
            ' builder, an unusable anchor, a missing theme context, an unusable viewport or an
            ' empty model returns Nothing, so the caller simply shows no menu.
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            If builder Is Nothing Then
                Return Nothing
            End If

            If String.IsNullOrWhiteSpace(ownerKey) Then
                Throw New ArgumentException("FileExplorer context menu requires a non-empty ownerKey.", NameOf(ownerKey))
            End If

            If Not IsUsableRect(anchorRectPx) Then
                Return Nothing
            End If

            ' When no theme context is available yet, no request is built, rather than building
            ' content without one.
            Dim context As JalriRexContext = ResolveContext(rootHost)
            If context Is Nothing Then
                Return Nothing
            End If

            ' The viewport is used below as both AvailableBoundsPx and InitialBoundsPx, and it
            ' must pass the same size test as the anchor.
            Dim viewportRectPx As SKRect = rootHost.GetSurfaceViewportPx(0.0F)
            If Not IsUsableRect(viewportRectPx) Then
                Return Nothing
            End If

            ' The model is built only after the cheaper checks pass. An empty model means there is
            ' nothing to show.
            Dim menuModel As DRAVOLIODropDownMenuModel = builder.Build()
            If menuModel Is Nothing OrElse menuModel.IsEmpty Then
                Return Nothing
            End If

            ' Trimming makes " explorer " and "explorer" the same OwnerKey value for the show
            ' policy.
            Dim ownerScopedKey As String = ownerKey.Trim()
            ' The content gets the context resolved now plus a function that can resolve it again
            ' from rootHost later. The wrapper lets executeCommand be Nothing.
            Dim content As New DropDownMenuFloatContent(
                context,
                menuModel,
                anchorRectPx,
                Sub(commandId As String)
                    If executeCommand IsNot Nothing Then
                        executeCommand(commandId)
                    End If
                End Sub,
                Function() ResolveContext(rootHost))

            ' The item and background menus share FloatKey "DRAVOLIO.ContextMenu", while the
            ' view-mode menu uses its own key. The layer is Interactive, or the parent's layer if
            ' that is higher.
            Dim request As New DRAVOLIOFloatRequest() With {
                .FloatKey = "DRAVOLIO.ContextMenu",
                .OwnerKey = ownerScopedKey,
                .Content = content,
                .RequestedSlot = DRAVOLIOFloatSlot.Popup,
                .RequestedLayer = ResolveMenuLayer(parentHandle),
                .RequestedPresentation = CreateMenuPresentation(),
                .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                .Shield = DRAVOLIOFloatShieldOptions.None,
                .AnchorRectPx = anchorRectPx,
                .AvailableBoundsPx = viewportRectPx,
                .InitialBoundsPx = viewportRectPx,
                .OnClosed = onClosed
            }
            ' With a parent float, the menu is tied to that parent through ParentHandle and the
            ' ParentFloat scope. Otherwise it is scoped to the owner key alone.
            If parentHandle IsNot Nothing Then
                request.ParentHandle = parentHandle
                request.RequestedScope = DRAVOLIOFloatScope.ParentFloat
            Else
                request.RequestedScope = DRAVOLIOFloatScope.Owner
            End If

            Return request
        End Function

        ''' <summary>
        ''' Builds the normalized item menu order for each location kind.
        ''' </summary>
        Private Shared Sub BuildItemMenu(builder As DRAVOLIODropDownMenuBuilder, item As DRAVOLIOFileExplorerItem)
            If builder Is Nothing Then
                Throw New ArgumentNullException(NameOf(builder))
            End If

            If item Is Nothing Then
                Return
            End If

            ' All flags are computed before any entry is added, and each path-based flag checks
            ' the disk. Example: a file deleted after listing still has a non-empty EffectivePath,
            ' so canCopyPath is True. ResolveExistingPhysicalPath returns empty, so Copy, Cut,
            ' Rename, Delete and Properties are off. Open in Windows is off too unless the icon
            ' kind marks a shell location.
            Dim openInWindowsAllowed As Boolean = CanOpenInWindows(item)
            Dim canCopyPath As Boolean = ResolveItemPath(item).Length > 0
            Dim canCopyItem As Boolean = ResolveExistingPhysicalPath(item).Length > 0
            Dim canModifyItem As Boolean = CanModifyPhysicalItem(item)
            Dim canOpenProperties As Boolean = ResolveExistingPhysicalPath(item).Length > 0

            ' Open comes first and is always enabled, whatever the location kind.
            builder.AddAction("Open", "fileExplorer.item.open", Nothing, True, "Enter", DRAVOLIODropDownMenuItemIntent.Default)

            Select Case item.LocationKind
                ' A virtual root offers Open and nothing else.
                Case DRAVOLIOFileExplorerLocationKind.VirtualRoot
                    Return
                ' Files and folders always get the full, fixed layout. Entries that can't run are
                ' disabled rather than removed.
                Case DRAVOLIOFileExplorerLocationKind.Folder, DRAVOLIOFileExplorerLocationKind.FileItem
                    builder.AddAction("Open in Windows", "fileExplorer.item.openInWindows", Nothing, openInWindowsAllowed, "", DRAVOLIODropDownMenuItemIntent.Default)
                    builder.AddSeparator()
                    builder.AddAction("Cut", "fileExplorer.item.cut", Nothing, canModifyItem, "Ctrl+X", DRAVOLIODropDownMenuItemIntent.Default)
                    builder.AddAction("Copy", "fileExplorer.item.copy", Nothing, canCopyItem, "Ctrl+C", DRAVOLIODropDownMenuItemIntent.Default)
                    builder.AddAction("Copy path", "fileExplorer.item.copyPath", Nothing, canCopyPath, "", DRAVOLIODropDownMenuItemIntent.Default)
                    builder.AddSeparator()
                    builder.AddAction("Rename", "fileExplorer.item.rename", Nothing, canModifyItem, "F2", DRAVOLIODropDownMenuItemIntent.Default)
                    ' Delete is added as a danger action but uses the same canModifyItem gate as
                    ' Cut and Rename.
                    builder.AddDangerAction("Delete", "fileExplorer.item.delete", Nothing, canModifyItem, "Del")
                    builder.AddSeparator()
                    builder.AddAction("Properties", "fileExplorer.item.properties", Nothing, canOpenProperties, "", DRAVOLIODropDownMenuItemIntent.Default)
                ' Drive roots get no Cut, Copy, Rename or Delete. CanModifyPhysicalItem accepts
                ' only Folder and FileItem, and it also rejects volume roots by path.
                Case DRAVOLIOFileExplorerLocationKind.DriveRoot
                    builder.AddAction("Open in Windows", "fileExplorer.item.openInWindows", Nothing, openInWindowsAllowed, "", DRAVOLIODropDownMenuItemIntent.Default)
                    builder.AddSeparator()
                    builder.AddAction("Copy path", "fileExplorer.item.copyPath", Nothing, canCopyPath, "", DRAVOLIODropDownMenuItemIntent.Default)
                    builder.AddSeparator()
                    builder.AddAction("Properties", "fileExplorer.item.properties", Nothing, canOpenProperties, "", DRAVOLIODropDownMenuItemIntent.Default)
                ' Special folders hide what they can't do instead of disabling it. The Copy and
                ' Copy path group appears if either one is possible, and each entry inside it
                ' keeps its own enabled state.
                Case DRAVOLIOFileExplorerLocationKind.SpecialFolder
                    If openInWindowsAllowed Then
                        builder.AddAction("Open in Windows", "fileExplorer.item.openInWindows", Nothing, True, "", DRAVOLIODropDownMenuItemIntent.Default)
                    End If

                    If canCopyPath OrElse canCopyItem Then
                        builder.AddSeparator()
                        builder.AddAction("Copy", "fileExplorer.item.copy", Nothing, canCopyItem, "Ctrl+C", DRAVOLIODropDownMenuItemIntent.Default)
                        builder.AddAction("Copy path", "fileExplorer.item.copyPath", Nothing, canCopyPath, "", DRAVOLIODropDownMenuItemIntent.Default)
                    End If

                    If canOpenProperties Then
                        builder.AddSeparator()
                        builder.AddAction("Properties", "fileExplorer.item.properties", Nothing, True, "", DRAVOLIODropDownMenuItemIntent.Default)
                    End If
                ' Any other kind gets at most Open, Open in Windows and Copy path, and each is
                ' added only when possible.
                Case Else
                    If openInWindowsAllowed Then
                        builder.AddAction("Open in Windows", "fileExplorer.item.openInWindows", Nothing, True, "", DRAVOLIODropDownMenuItemIntent.Default)
                    End If

                    If canCopyPath Then
                        builder.AddSeparator()
                        builder.AddAction("Copy path", "fileExplorer.item.copyPath", Nothing, True, "", DRAVOLIODropDownMenuItemIntent.Default)
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Builds the normalized blank-area menu.
        ''' </summary>
        Private Shared Sub BuildBackgroundMenu(builder As DRAVOLIODropDownMenuBuilder, currentFolder As DRAVOLIOFileExplorerItem)
            If builder Is Nothing Then
                Throw New ArgumentNullException(NameOf(builder))
            End If

            ' Paste is the only background entry. It is always added and enabled only when
            ' CanPasteIntoCurrentFolder agrees.
            Dim canPaste As Boolean = CanPasteIntoCurrentFolder(currentFolder)
            builder.AddAction("Paste", "fileExplorer.folder.paste", Nothing, canPaste, "Ctrl+V", DRAVOLIODropDownMenuItemIntent.Default)
        End Sub

        ''' <summary>
        ''' True only when the folder is marked IsFolder, its path exists as a directory right now,
        ''' and the Windows Forms clipboard holds a file drop list.
        ''' </summary>
        Private Shared Function CanPasteIntoCurrentFolder(currentFolder As DRAVOLIOFileExplorerItem) As Boolean
            If currentFolder Is Nothing OrElse Not currentFolder.IsFolder Then
                Return False
            End If

            If ResolveExistingDirectoryPath(currentFolder).Length <= 0 Then
                Return False
            End If

            ' Reading the clipboard can throw, for example off an STA thread or while another
            ' process holds it. Any failure counts as "nothing to paste".
            Try
                Return System.Windows.Forms.Clipboard.ContainsFileDropList()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                    ex,
                    Nothing,
                    NameOf(CanPasteIntoCurrentFolder))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Shell locations, identified by icon kind, may open in Windows without a physical path.
        ''' Anything else needs a path that exists on disk.
        ''' </summary>
        Private Shared Function CanOpenInWindows(item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then
                Return False
            End If

            If IsExternalShellLocation(item) Then
                Return True
            End If

            Return ResolveExistingPhysicalPath(item).Length > 0
        End Function

        ''' <summary>
        ''' Only Folder and FileItem kinds whose path exists and is not a volume root count as
        ''' modifiable for Cut, Rename and Delete.
        ''' </summary>
        Private Shared Function CanModifyPhysicalItem(item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then
                Return False
            End If

            Select Case item.LocationKind
                Case DRAVOLIOFileExplorerLocationKind.Folder, DRAVOLIOFileExplorerLocationKind.FileItem
                Case Else
                    Return False
            End Select

            ' The path is checked again here, independently of the flags computed in
            ' BuildItemMenu.
            Dim resourcePath As String = ResolveExistingPhysicalPath(item)
            If resourcePath.Length <= 0 Then
                Return False
            End If

            Try
                Dim rootPath As String = IO.Path.GetPathRoot(resourcePath)
                ' Example: for "C:\" GetPathRoot gives "C:\", both sides trim to "C:" and match,
                ' so the item is refused. For "C:\Data", "C:\Data" differs from "C:", so it
                ' passes. For a relative path the root is empty and the check is skipped.
                Dim normalizedItemPath As String = resourcePath.TrimEnd("\"c)
                Dim normalizedRootPath As String = If(rootPath, String.Empty).TrimEnd("\"c)
                If normalizedRootPath.Length > 0 AndAlso String.Equals(normalizedItemPath, normalizedRootPath, StringComparison.OrdinalIgnoreCase) Then
                    Return False
                End If
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                    ex,
                    Nothing,
                    NameOf(CanModifyPhysicalItem))
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Returns the resolved path only if a file or directory exists there at call time,
        ''' otherwise empty. Errors from the existence checks end in empty as well.
        ''' </summary>
        Private Shared Function ResolveExistingPhysicalPath(item As DRAVOLIOFileExplorerItem) As String
            Dim resourcePath As String = ResolveItemPath(item)
            If resourcePath.Length <= 0 Then
                Return String.Empty
            End If

            Try
                If IO.File.Exists(resourcePath) OrElse IO.Directory.Exists(resourcePath) Then
                    Return resourcePath
                End If
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                    ex,
                    Nothing,
                    NameOf(ResolveExistingPhysicalPath))
            End Try

            Return String.Empty
        End Function

        ''' <summary>
        ''' Like ResolveExistingPhysicalPath, but it accepts directories only, so a path to a file
        ''' yields empty.
        ''' </summary>
        Private Shared Function ResolveExistingDirectoryPath(item As DRAVOLIOFileExplorerItem) As String
            Dim resourcePath As String = ResolveItemPath(item)
            If resourcePath.Length <= 0 Then
                Return String.Empty
            End If

            Try
                If IO.Directory.Exists(resourcePath) Then
                    Return resourcePath
                End If
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                    ex,
                    Nothing,
                    NameOf(ResolveExistingDirectoryPath))
            End Try

            Return String.Empty
        End Function

        ''' <summary>
        ''' EffectivePath wins, and BuildCanonicalPath is used only when it is null or whitespace.
        ''' The result is trimmed and never Nothing, so callers can test Length directly.
        ''' </summary>
        Private Shared Function ResolveItemPath(item As DRAVOLIOFileExplorerItem) As String
            If item Is Nothing Then
                Return String.Empty
            End If

            Dim resourcePath As String = item.EffectivePath
            If String.IsNullOrWhiteSpace(resourcePath) Then
                resourcePath = item.BuildCanonicalPath()
            End If

            Return (If(resourcePath, String.Empty)).Trim()
        End Function

        ''' <summary>
        ''' Decided by icon kind alone. The path is never looked at.
        ''' </summary>
        Private Shared Function IsExternalShellLocation(item As DRAVOLIOFileExplorerItem) As Boolean
            If item Is Nothing Then
                Return False
            End If

            Select Case item.IconKind
                Case DRAVOLIOIconObjectKind.MyPhoneLocation, _
                     DRAVOLIOIconObjectKind.Location, _
                     DRAVOLIOIconObjectKind.LocationWithPath
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Example: a parent above Interactive keeps its own layer. A parent at or below
        ''' Interactive, or no parent, gives Interactive, so the menu is never requested below that
        ''' level.
        ''' </summary>
        Private Shared Function ResolveMenuLayer(parentHandle As DRAVOLIOFloatHandle) As DRAVOLIOFloatLayerLevel
            If parentHandle Is Nothing Then
                Return DRAVOLIOFloatLayerLevel.Interactive
            End If

            Return If(parentHandle.Layer > DRAVOLIOFloatLayerLevel.Interactive, parentHandle.Layer, DRAVOLIOFloatLayerLevel.Interactive)
        End Function

        ''' <summary>
        ''' Item and background menus use the context-menu presentation profile. The view-mode menu
        ''' uses the drop-down profile instead.
        ''' </summary>
        Private Shared Function CreateMenuPresentation() As DRAVOLIOFloatPresentation
            Return DRAVOLIOFloatPresentationProfiles.AnchoredContextMenu()
        End Function

        ''' <summary>
        ''' Any exception while fetching the theme context becomes Nothing, which makes
        ''' CreateMenuRequest return no request. The same function is passed to the content so it
        ''' can resolve the context again later.
        ''' </summary>
        Private Shared Function ResolveContext(rootHost As DRAVOLIOSkiaRootHost) As JalriRexContext
            If rootHost Is Nothing Then
                Return Nothing
            End If

            Try
                Return rootHost.ThemeHostCore.TryGetContext()
            Catch ex As Exception
                Diagnostics.DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(
                    ex,
                    Nothing,
                    NameOf(ResolveContext))
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Rejects empty rectangles and any with a width or height of 1 px or less. Example: a 1×20
        ''' rectangle fails because a Width of 1 is not greater than 1.
        ''' </summary>
        Private Shared Function IsUsableRect(rect As SKRect) As Boolean
            Return Not rect.IsEmpty AndAlso
                   rect.Width > 1.0F AndAlso
                   rect.Height > 1.0F
        End Function
    End Class
End Namespace
