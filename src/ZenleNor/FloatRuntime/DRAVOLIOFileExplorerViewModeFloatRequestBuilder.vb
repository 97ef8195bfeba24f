' Builds a Popup Float request for a FileExplorer view-mode menu with four checked entries
' (Details, List, Tiles and Large icons), marking the current mode. CreateRequest checks the host,
' owner key, anchor, theme context and viewport, builds the menu, and routes a chosen command id
' through ExecuteViewModeCommand, which maps it back to a DRAVOLIOListViewMode before calling
' onSelected. Show wraps CreateRequest and passes the request straight to the host's
' FloatRuntimeCore, returning the handle or throwing when the runtime rejects it. The command-id
' constants tie BuildViewModeMenu to TryMapCommandToMode.
Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Components
Imports ZenleNor.Components.DropDownMenu
Imports ZenleNor.Host
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.FloatRuntime
    ''' <summary>
    ''' Builds Task Float requests for FileExplorer view-mode menus.
    ''' Callers supply only menu data; rendering, anchoring, and dismissal
    ''' remain owned by the generic Float runtime.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFileExplorerViewModeFloatRequestBuilder
        ''' <summary>
        ''' Each id is written into the menu by BuildViewModeMenu and read back by
        ''' TryMapCommandToMode. Changing one place without the other makes that entry do nothing.
        ''' </summary>
        Private Const CommandDetails As String = "fileExplorer.viewMode.details"
        Private Const CommandList As String = "fileExplorer.viewMode.list"
        Private Const CommandTiles As String = "fileExplorer.viewMode.tiles"
        Private Const CommandLargeIcons As String = "fileExplorer.viewMode.largeIcons"

        Private Sub New()
            ' 静态工具类，禁止实例化。
        End Sub

        ''' <summary>
        ''' Creates a view-mode menu request for the currently active FileExplorer surface.
        ''' The request reuses the common DropDownMenu Float content so Detail, List, Tiles,
        ''' and Large Icons share one menu appearance and interaction contract.
        ''' </summary>
        Friend Shared Function CreateRequest(
            rootHost As DRAVOLIOSkiaRootHost,
            ownerKey As String,
            currentMode As DRAVOLIOListViewMode,
            anchorRectPx As SKRect,
            Optional parentHandle As DRAVOLIOFloatHandle = Nothing,
            Optional onSelected As Action(Of DRAVOLIOListViewMode) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
            ' A null host or a blank ownerKey throws. Every later failure (anchor, context,
            ' viewport, empty model) returns Nothing instead.
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            If String.IsNullOrWhiteSpace(ownerKey) Then
                Throw New ArgumentException("ViewMode Float requires a non-empty ownerKey.", NameOf(ownerKey))
            End If

            If Not IsUsableRect(anchorRectPx) Then
                Return Nothing
            End If

            Dim context As JalriRexContext = ResolveContext(rootHost)
            If context Is Nothing Then
                Return Nothing
            End If

            ' The viewport serves as both the available and the initial bounds, and it must pass
            ' the same size test as the anchor.
            Dim viewportRectPx As SKRect = rootHost.GetSurfaceViewportPx(0.0F)
            If Not IsUsableRect(viewportRectPx) Then
                Return Nothing
            End If

            ' The menu is built only after the host, anchor, context and viewport checks pass.
            Dim builder As DRAVOLIODropDownMenuBuilder = DRAVOLIODropDownMenuBuilder.Create()
            BuildViewModeMenu(builder, currentMode)
            Dim menuModel As DRAVOLIODropDownMenuModel = builder.Build()
            If menuModel Is Nothing OrElse menuModel.IsEmpty Then
                Return Nothing
            End If

            ' Trimming makes owner keys that differ only by surrounding spaces the same OwnerKey
            ' value.
            Dim ownerScopedKey As String = ownerKey.Trim()
            ' Selections reach the caller only through ExecuteViewModeCommand, which ignores ids
            ' that don't map to a mode. The context function lets the content resolve the theme
            ' again later.
            Dim content As New DropDownMenuFloatContent(
                context,
                menuModel,
                anchorRectPx,
                Sub(commandId As String)
                    ExecuteViewModeCommand(commandId, onSelected)
                End Sub,
                Function() ResolveContext(rootHost))

            ' Its FloatKey differs from the item context menu's "DRAVOLIO.ContextMenu". The layer
            ' is Interactive, or the parent's layer if that is higher.
            Dim request As New DRAVOLIOFloatRequest() With {
                .FloatKey = "DRAVOLIO.FileExplorer.ViewModeMenu",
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
            ' With a parent, the menu is scoped to that parent float. Otherwise it is scoped to
            ' the owner key.
            If parentHandle IsNot Nothing Then
                request.ParentHandle = parentHandle
                request.RequestedScope = DRAVOLIOFloatScope.ParentFloat
            Else
                request.RequestedScope = DRAVOLIOFloatScope.Owner
            End If

            Return request
        End Function

        ''' <summary>
        ''' Compatibility entry for handle-based usage.
        ''' It delegates to the canonical float runtime request pipeline.
        ''' </summary>
        Friend Shared Function Show(
            rootHost As DRAVOLIOSkiaRootHost,
            ownerKey As String,
            currentMode As DRAVOLIOListViewMode,
            anchorRectPx As SKRect,
            Optional parentHandle As DRAVOLIOFloatHandle = Nothing,
            Optional onSelected As Action(Of DRAVOLIOListViewMode) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If

            ' When CreateRequest returns Nothing, the runtime is never called and the caller gets
            ' no handle. A blank ownerKey still throws from inside CreateRequest.
            Dim request As DRAVOLIOFloatRequest = CreateRequest(rootHost, ownerKey, currentMode, anchorRectPx, parentHandle, onSelected, onClosed)
            If request Is Nothing Then
                Return Nothing
            End If

            Return ShowCompatibility(rootHost, request)
        End Function

        ''' <summary>
        ''' Builds the checked view-mode entries, marking the current mode.
        ''' </summary>
        Private Shared Sub BuildViewModeMenu(builder As DRAVOLIODropDownMenuBuilder, currentMode As DRAVOLIOListViewMode)
            If builder Is Nothing Then
                Throw New ArgumentNullException(NameOf(builder))
            End If

            ' Only the entry equal to currentMode is checked, so a mode outside these four leaves
            ' every entry unchecked. All four entries are always enabled.
            builder.AddCheckedAction("Details", CommandDetails, Nothing, currentMode = DRAVOLIOListViewMode.Details, True, "")
            builder.AddCheckedAction("List", CommandList, Nothing, currentMode = DRAVOLIOListViewMode.List, True, "")
            builder.AddCheckedAction("Tiles", CommandTiles, Nothing, currentMode = DRAVOLIOListViewMode.Tiles, True, "")
            builder.AddCheckedAction("Large icons", CommandLargeIcons, Nothing, currentMode = DRAVOLIOListViewMode.LargeIcon, True, "")
        End Sub

        ''' <summary>
        ''' Nothing happens when onSelected is missing or the id is unknown, so an unmapped command
        ''' never reports a mode.
        ''' </summary>
        Private Shared Sub ExecuteViewModeCommand(commandId As String, onSelected As Action(Of DRAVOLIOListViewMode))
            Dim mode As DRAVOLIOListViewMode
            If onSelected IsNot Nothing AndAlso TryMapCommandToMode(commandId, mode) Then
                onSelected(mode)
            End If
        End Sub

        Private Shared Function TryMapCommandToMode(commandId As String, ByRef mode As DRAVOLIOListViewMode) As Boolean
            ' A null id becomes empty, and every id is trimmed before matching, so "
            ' fileExplorer.viewMode.list " maps to List. An unmatched id sets Details only so the
            ' ByRef has a value, and the False result keeps it from being used.
            Select Case (If(commandId, String.Empty)).Trim()
                Case CommandDetails
                    mode = DRAVOLIOListViewMode.Details
                    Return True
                Case CommandList
                    mode = DRAVOLIOListViewMode.List
                    Return True
                Case CommandTiles
                    mode = DRAVOLIOListViewMode.Tiles
                    Return True
                Case CommandLargeIcons
                    mode = DRAVOLIOListViewMode.LargeIcon
                    Return True
                Case Else
                    mode = DRAVOLIOListViewMode.Details
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Example: a parent layer above Interactive is kept. Otherwise, or with no parent, the
        ''' menu is requested at Interactive.
        ''' </summary>
        Private Shared Function ResolveMenuLayer(parentHandle As DRAVOLIOFloatHandle) As DRAVOLIOFloatLayerLevel
            If parentHandle Is Nothing Then
                Return DRAVOLIOFloatLayerLevel.Interactive
            End If

            Return If(parentHandle.Layer > DRAVOLIOFloatLayerLevel.Interactive, parentHandle.Layer, DRAVOLIOFloatLayerLevel.Interactive)
        End Function

        ''' <summary>
        ''' This uses the drop-down profile, where the item context menus use AnchoredContextMenu.
        ''' </summary>
        Private Shared Function CreateMenuPresentation() As DRAVOLIOFloatPresentation
            Return DRAVOLIOFloatPresentationProfiles.AnchoredDropDownMenu()
        End Function

        ''' <summary>
        ''' Any exception while fetching the theme context becomes Nothing, and CreateRequest then
        ''' returns no request.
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
        ''' Rejects empty rectangles and any 1 px or less in width or height. Example: 300×1 fails
        ''' on Height.
        ''' </summary>
        Private Shared Function IsUsableRect(rect As SKRect) As Boolean
            Return Not rect.IsEmpty AndAlso
                   rect.Width > 1.0F AndAlso
                   rect.Height > 1.0F
        End Function

        ''' <summary>
        ''' A Rejected status throws with the runtime's Reason. Any other status returns
        ''' result.Handle, and a Nothing result returns Nothing.
        ''' </summary>
        Private Shared Function ShowCompatibility(rootHost As DRAVOLIOSkiaRootHost, request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle
            If rootHost Is Nothing OrElse request Is Nothing Then
                Return Nothing
            End If

            Dim result As DRAVOLIOFloatShowResult = rootHost.FloatRuntimeCore.ShowEx(request)
            If result IsNot Nothing AndAlso result.Status = DRAVOLIOFloatShowStatus.Rejected Then
                Throw New InvalidOperationException("Float show rejected: " & result.Reason)
            End If

            Return If(result Is Nothing, Nothing, result.Handle)
        End Function
    End Class
End Namespace
