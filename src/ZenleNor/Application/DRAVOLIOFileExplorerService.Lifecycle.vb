' Shows a file-explorer view in a float on the root host's float runtime, closes it, and reports
' each close to caller callbacks as either an accept or a cancel. Every entry builds a request and
' passes it to ShowRequestEx. ShowRequestEx wraps the request's closed callback and keeps a count
' of open floats per owner key in a lock-guarded dictionary, and CloseByOwner reads that count.
' Entries that return a handle wrap the Ex variants and turn a rejected show into an exception. A
' caller-supplied view has its events wired once and retargeted on each request, so its context
' menus, view-mode picker and rename warnings open as child floats of the explorer float that most
' recently used that view.
Option Explicit On
Option Infer Off
Option Strict On

Imports System
Imports System.Runtime.CompilerServices
Imports ZenleNor.Components
Imports ZenleNor.FloatRuntime
Imports ZenleNor.Host
Imports ZenleNor.Layout
Imports SkiaSharp

Namespace ZenleNor.Application

    ''' <summary>
    ''' File Explorer float lifecycle service.
    '''
    ''' Responsibilities:
    '''
    ''' - create FloatRuntime requests for a file-explorer control
    ''' - show/close the file-explorer float surface
    ''' - connect the optional rename TextBox closed requirement to the explorer float close flow
    '''
    ''' This class owns the high-level FLOAT flow only.
    ''' It does not understand how folders are scanned, selected, renamed, copied, moved or deleted.
    '''
    ''' Common entry:
    '''
    ''' - ShowComputer(...)
    ''' - ShowComputerEx(...)
    '''
    ''' Advanced entry:
    '''
    ''' - CreateRequest / Show / ShowEx / CloseByOwner
    '''
    ''' ShowExplorer entry points are new-orientation views:
    '''
    ''' - ShowComputer entry points route to the unified FileExplorerView Computer mode.
    ''' - Cancel closes without producing DRAVOLIOFileExplorerFloatResult.
    ''' - Accept produces DRAVOLIOFileExplorerFloatResult through DRAVOLIOFloatClosedEventArgs.Result.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFileExplorerService

        ''' <summary>
        ''' Fallback owner key for callers that pass Nothing, an empty string or only whitespace.
        ''' Child floats append suffixes such as ".ViewMode" to whichever key was resolved.
        ''' </summary>
        Private Const DefaultOwnerKey As String = "DRAVOLIO.FileExplorer.Service"
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        Private ReadOnly _ownerGate As New Object()
        ''' <summary>
        ''' Counts shown floats per trimmed owner key using ordinal comparison, so "Owner" and
        ''' "owner" are separate entries. A key is present only while its count is at least 1,
        ''' because UnregisterOwnerKey removes the key instead of storing zero.
        ''' </summary>
        Private ReadOnly _activeOwnerKeys As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        ''' <summary>
        ''' Entries are keyed weakly by view instance, so an entry does not keep its view alive.
        ''' Each value is the mutable target that the view's event handlers read every time they
        ''' fire.
        ''' </summary>
        Private ReadOnly _explorerWirings As New ConditionalWeakTable(Of DRAVOLIOFileExplorerView, ExplorerWiring)()

        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost)
            If rootHost Is Nothing Then Throw New ArgumentNullException(NameOf(rootHost))
            _rootHost = rootHost
        End Sub

#Region " Common ComputerPage entry "

        ''' <summary>
        ''' Common entry for ComputerPage in the new file-explorer orientation.
        '''
        ''' This method only creates the shell and opens the Computer root.
        ''' Business data, caches, scanning and navigation state stay inside the file-explorer view.
        ''' </summary>
        Friend Function ShowComputer(
            Optional ownerKey As String = DefaultOwnerKey,
            Optional onClosed As Action = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatHandle

            ' A Rejected status becomes an InvalidOperationException inside
            ' ToCompatibilityFloatHandle. Any other status returns the result's handle.
            Return ToCompatibilityFloatHandle(ShowComputerEx(ownerKey, onClosed, onAccepted, onCancelled))
        End Function

        ''' <summary>
        ''' Extended ComputerPage entry that preserves reject reason.
        ''' </summary>
        Friend Function ShowComputerEx(
            Optional ownerKey As String = DefaultOwnerKey,
            Optional onClosed As Action = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatShowResult

            ' Adapts the simple overload by using default options and no opened callback, and by
            ' wrapping the parameterless onClosed so it ignores the closed arguments.
            Return ShowComputerEx(ownerKey, DRAVOLIOFileExplorerFloatOptions.CreateDefault(),
                Nothing, ToClosedCallback(onClosed), onAccepted, onCancelled)
        End Function

        ''' <summary>
        ''' Advanced ComputerPage entry. Opens the normal file-explorer shell and switches the view to Computer mode.
        ''' </summary>
        Friend Function ShowComputer(
            ownerKey As String,
            options As DRAVOLIOFileExplorerFloatOptions,
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityFloatHandle(ShowComputerEx(ownerKey, options, onOpened, onClosed, onAccepted, onCancelled))
        End Function

        ''' <summary>
        ''' Extended ComputerPage entry that preserves reject reason.
        ''' </summary>
        Friend Function ShowComputerEx(
            ownerKey As String,
            options As DRAVOLIOFileExplorerFloatOptions,
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatShowResult

            ' The composed accept/cancel callback becomes the request's OnClosed. ShowRequestEx
            ' later wraps it again, so owner bookkeeping runs after it.
            Dim request As DRAVOLIOFloatRequest = CreateComputerRequest(ownerKey, options, onOpened, ComposeExplorerClosedCallback(onClosed, onAccepted, onCancelled))
            Return ShowRequestEx(request)
        End Function

        ''' <summary>
        ''' Create the float request for the common ComputerPage entry.
        ''' The new view handles Computer-root scanning by itself when the initial float-surface is shown.
        ''' </summary>
        Friend Function CreateComputerRequest(
            Optional ownerKey As String = DefaultOwnerKey,
            Optional options As DRAVOLIOFileExplorerFloatOptions = Nothing,
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            Dim normalizedOwnerKey As String = NormalizeOwnerKey(ownerKey)
            ' Cloning means the forced root flag below never changes the caller's options object.
            ' When options is Nothing, a fresh default set is used instead.
            Dim safeOptions As DRAVOLIOFileExplorerFloatOptions = If(options, DRAVOLIOFileExplorerFloatOptions.CreateDefault()).Clone()
            ' Set whatever the caller passed, so every request built on this path asks for the
            ' default Computer root.
            safeOptions.UseDefaultComputerRoot = True

            ' Bounds here always come from the centered viewport default. The options' BoundsPx is
            ' ignored on this path, unlike in CreateRequest.
            Return DRAVOLIOFileExplorerFloatRequestBuilder.CreateRequest(
                _rootHost,
                normalizedOwnerKey,
                safeOptions,
                GetDefaultExplorerBoundsPx(),
                DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                DRAVOLIOFloatShieldOptions.None,
                onOpened,
                onClosed)
        End Function

#End Region

#Region " Normal file-explorer entry "

        ''' <summary>
        ''' Common normal file-explorer entry.
        ''' </summary>
        Friend Function Show(
            options As DRAVOLIOFileExplorerFloatOptions,
            Optional ownerKey As String = DefaultOwnerKey,
            Optional onClosed As Action = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityFloatHandle(ShowEx(options, ownerKey, onClosed, onAccepted, onCancelled))
        End Function

        ''' <summary>
        ''' Extended normal file-explorer entry that preserves reject reason.
        ''' </summary>
        Friend Function ShowEx(
            options As DRAVOLIOFileExplorerFloatOptions,
            Optional ownerKey As String = DefaultOwnerKey,
            Optional onClosed As Action = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatShowResult

            ' Reorders the arguments into the advanced overload, passes no opened callback, and
            ' adapts onClosed to the closed-arguments signature.
            Return ShowEx(ownerKey, options, Nothing, ToClosedCallback(onClosed), onAccepted, onCancelled)
        End Function

        ''' <summary>
        ''' Advanced normal file-explorer entry.
        ''' </summary>
        Friend Function Show(
            ownerKey As String,
            options As DRAVOLIOFileExplorerFloatOptions,
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatHandle

            Return ToCompatibilityFloatHandle(ShowEx(ownerKey, options, onOpened, onClosed, onAccepted, onCancelled))
        End Function

        ''' <summary>
        ''' Extended normal file-explorer entry that preserves reject reason.
        ''' </summary>
        Friend Function ShowEx(
            ownerKey As String,
            options As DRAVOLIOFileExplorerFloatOptions,
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing,
            Optional onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult) = Nothing,
            Optional onCancelled As Action = Nothing) As DRAVOLIOFloatShowResult

            ' Same flow as the Computer path, except that the options' own bounds and root
            ' settings are kept.
            Dim request As DRAVOLIOFloatRequest = CreateRequest(ownerKey, options, onOpened, ComposeExplorerClosedCallback(onClosed, onAccepted, onCancelled))
            Return ShowRequestEx(request)
        End Function

        ''' <summary>
        ''' Advanced normal file-explorer builder entry.
        ''' </summary>
        Friend Function CreateRequest(
            ownerKey As String,
            options As DRAVOLIOFileExplorerFloatOptions,
            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest

            Dim normalizedOwnerKey As String = NormalizeOwnerKey(ownerKey)
            ' Cloning keeps the request builder from sharing the caller's options instance.
            Dim safeOptions As DRAVOLIOFileExplorerFloatOptions = If(options, DRAVOLIOFileExplorerFloatOptions.CreateDefault()).Clone()

            ' ResolveInitialBoundsPx keeps options.BoundsPx when its width and height both exceed
            ' one pixel. Otherwise it falls back to the centered default, which can itself be
            ' SKRect.Empty when the viewport is unusable.
            Return DRAVOLIOFileExplorerFloatRequestBuilder.CreateRequest(
                _rootHost,
                normalizedOwnerKey,
                safeOptions,
                ResolveInitialBoundsPx(safeOptions.BoundsPx),
                DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                DRAVOLIOFloatShieldOptions.None,
                onOpened,
                onClosed)
        End Function

#End Region

#Region " Explorer entry "

        ''' <summary>
        ''' Common new-orientation explorer entry.
        ''' </summary>
        Friend Function ShowExplorer(
                explorer As DRAVOLIOFileExplorerView,
                Optional ownerKey As String = DefaultOwnerKey,
                Optional onClosed As Action = Nothing) As DRAVOLIOFloatHandle
            Return ToCompatibilityFloatHandle(ShowExplorerEx(explorer, ownerKey, onClosed))
        End Function

        ''' <summary>
        ''' Extended new-orientation explorer entry that preserves reject reason.
        ''' </summary>
        Friend Function ShowExplorerEx(
                explorer As DRAVOLIOFileExplorerView,
                Optional ownerKey As String = DefaultOwnerKey,
                Optional onClosed As Action = Nothing) As DRAVOLIOFloatShowResult
            ' The default bounds are computed from the current viewport at call time, not when the
            ' service was built.
            Return ShowExplorerEx(explorer, ownerKey, GetDefaultExplorerBoundsPx(),
                                  DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow, Nothing, ToClosedCallback(onClosed))
        End Function

        ''' <summary>
        ''' Common new-orientation explorer entry with explicit bounds.
        ''' </summary>
        Friend Function ShowExplorer(
                explorer As DRAVOLIOFileExplorerView,
                ownerKey As String,
                initialBoundsPx As SKRect,
                Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
            Return ToCompatibilityFloatHandle(ShowExplorerEx(explorer, ownerKey, initialBoundsPx, showPolicy, onOpened, onClosed))
        End Function

        ''' <summary>
        ''' Extended explorer entry with explicit bounds that preserves reject reason.
        ''' </summary>
        Friend Function ShowExplorerEx(
                explorer As DRAVOLIOFileExplorerView,
                ownerKey As String,
                initialBoundsPx As SKRect,
                Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult
            Dim request As DRAVOLIOFloatRequest = CreateExplorerRequest(explorer, ownerKey, initialBoundsPx, showPolicy, onOpened, onClosed)
            Return ShowRequestEx(request)
        End Function

        ''' <summary>
        ''' Advanced new-orientation explorer entry with caller-provided bounds for the explorer shell.
        ''' </summary>
        Friend Function ShowExplorerAt(
                explorer As DRAVOLIOFileExplorerView,
                explorerBoundsPx As SKRect,
                Optional ownerKey As String = DefaultOwnerKey,
                Optional onClosed As Action = Nothing) As DRAVOLIOFloatHandle
            Return ToCompatibilityFloatHandle(ShowExplorerAtEx(explorer, explorerBoundsPx, ownerKey, onClosed))
        End Function

        ''' <summary>
        ''' Extended advanced new-orientation explorer entry that preserves reject reason.
        ''' </summary>
        Friend Function ShowExplorerAtEx(
                explorer As DRAVOLIOFileExplorerView,
                explorerBoundsPx As SKRect,
                Optional ownerKey As String = DefaultOwnerKey,
                Optional onClosed As Action = Nothing) As DRAVOLIOFloatShowResult
            ' explorerBoundsPx still passes through ResolveInitialBoundsPx in
            ' CreateExplorerRequest, so a degenerate rectangle here ends up as the default
            ' centered bounds.
            Return ShowExplorerEx(explorer, ownerKey, explorerBoundsPx, DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow, Nothing, ToClosedCallback(onClosed))
        End Function

        ''' <summary>
        ''' Create a float request for an existing DRAVOLIOFileExplorerView instance.
        ''' </summary>
        Friend Function CreateExplorerRequest(
                explorer As DRAVOLIOFileExplorerView,
                Optional ownerKey As String = DefaultOwnerKey,
                Optional initialBoundsPx As SKRect = Nothing,
                Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
            ' Throws before any wiring or content is created, so a null view never gets a table
            ' entry.
            If explorer Is Nothing Then
                Throw New ArgumentNullException(NameOf(explorer))
            End If

            Dim normalizedOwnerKey As String = NormalizeOwnerKey(ownerKey)
            ' A new content object is made for each request. ReleaseExplorerWiring compares this
            ' object's identity to decide whether a closing float still owns the view's wiring.
            Dim content As New DRAVOLIOFloatControlsContent("DRAVOLIOFileExplorerFloatContent", _rootHost.ThemeHostCore, AddressOf _rootHost.RequestInvalidate)
            ' The view's handlers are wired once per view instance. Each later request for the
            ' same view retargets them, and closing the float releases this content from them.
            content.Add(explorer)
            ' The float receives pointer, keyboard and text input. Escape closes it, and a click
            ' outside is swallowed without closing the float.
            content.AcceptsPointerInput = True
            content.AcceptsKeyboardInput = True
            content.AcceptsTextInput = True
            content.CloseOnEscape = True
            content.CloseOnOutsidePointer = False
            content.SwallowOutsidePointer = True

            ' Stays Nothing until the runtime invokes OnOpened. The lambda handed to the wiring
            ' reads this captured variable on every call, so a child float requested before
            ' opening gets no parent handle.
            Dim openedHandle As DRAVOLIOFloatHandle = Nothing
            WireExplorerToFloat(explorer, content, normalizedOwnerKey, Function() openedHandle)

            Dim request As New DRAVOLIOFloatRequest() With {
                .FloatKey = "DRAVOLIO.FileExplorer",
                .OwnerKey = normalizedOwnerKey,
                .Content = content,
                .ShowPolicy = showPolicy,
                .Shield = DRAVOLIOFloatShieldOptions.None,
                .InitialBoundsPx = ResolveInitialBoundsPx(initialBoundsPx),
                .OnOpened = Sub(handle As DRAVOLIOFloatHandle)
                                ' The handle is published to the wiring's parent getter before the
                                ' caller's own onOpened runs.
                                openedHandle = handle
                                If onOpened IsNot Nothing Then onOpened(handle)
                            End Sub,
                .OnClosed = Sub(args As DRAVOLIOFloatClosedEventArgs)
                                ' Runs before the caller's onClosed, so by the time caller code
                                ' runs, the view's handlers no longer point at this content.
                                ReleaseExplorerWiring(explorer, content)
                                If onClosed IsNot Nothing Then onClosed(args)
                            End Sub
            }

            ' When the viewport is not usable, AvailableBoundsPx is left at the value
            ' DRAVOLIOFloatRequest starts with.
            Dim hostViewportPx As SKRect = _rootHost.GetSurfaceViewportPx(0F)
            If IsUsableRect(hostViewportPx) Then
                request.AvailableBoundsPx = hostViewportPx
            End If

            Return request
        End Function

#End Region

#Region " Initial bounds "

        Friend Function GetDefaultExplorerBoundsPx() As SKRect
            ' Reads the viewport fresh on every call, so a resized host yields new default bounds.
            Dim availableBounds As SKRect = _rootHost.GetSurfaceViewportPx(0F)
            Return GetDefaultExplorerBoundsPx(availableBounds)
        End Function

        Friend Function GetDefaultExplorerBoundsPx(availableBoundsPx As SKRect) As SKRect
            ' When the viewport is unusable this returns SKRect.Empty, and callers pass that on as
            ' the request's initial bounds.
            If Not IsUsableRect(availableBoundsPx) Then Return SKRect.Empty

            ' A DPI of zero, a negative value, NaN or infinity is replaced with 1 before sizing.
            Dim dpi As Single = SafeDpi(_rootHost.GetDpi())
            Dim centered As SKRect = DRAVOLIOFloatSurfaceSizeResolver.ResolveCenteredBoundsPixel(DRAVOLIOFloatSurfaceKind.FileExplorer, availableBoundsPx, dpi, DRAVOLIOSize.Default, DRAVOLIOControlDensity.Default)
            ' If the resolver returns a rectangle no wider or taller than one pixel, the explorer
            ' fills the whole available area instead.
            If IsUsableRect(centered) Then Return centered

            Return availableBoundsPx
        End Function

        Private Function ResolveInitialBoundsPx(boundsPx As SKRect) As SKRect
            ' Bounds supplied by the caller win only when they pass the same size test. Otherwise
            ' the viewport-centered default is used.
            If IsUsableRect(boundsPx) Then Return boundsPx
            Return GetDefaultExplorerBoundsPx()
        End Function

        Private Shared Function IsUsableRect(rect As SKRect) As Boolean
            ' For example, a 1 by 1 rectangle fails, a 1.5 by 2 rectangle passes, and any empty
            ' rectangle fails regardless of size.
            Return Not rect.IsEmpty AndAlso rect.Width > 1F AndAlso rect.Height > 1F
        End Function

        Private Shared Function SafeDpi(value As Single) As Single
            ' For example, GetDpi returning 0, -2, NaN or positive infinity gives 1, while 1.25 is
            ' returned unchanged.
            If value <= 0F OrElse Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 1F
            Return value
        End Function

#End Region

#Region " Show / Close "

        ''' <summary>
        ''' Used for child floats such as menus and warnings. It throws on rejection and the
        ''' handlers discard the returned handle.
        ''' </summary>
        Private Function ShowRequest(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatHandle
            Return ToCompatibilityFloatHandle(ShowRequestEx(request))
        End Function

        Friend Function ShowRequestEx(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatShowResult
            If request Is Nothing Then
                Throw New ArgumentNullException(NameOf(request))
            End If

            ' FileExplorerService must own active-owner bookkeeping on every path:
            ' runtime callbacks, direct closed callbacks, and runtime failures.
            Dim protectedRequest As DRAVOLIOFloatRequest = ProtectOwnedRequest(request)
            ' The key is read back after ProtectOwnedRequest has already stored the normalized
            ' form on the request, so this count and the wrapped OnClosed release the same key.
            Dim normalizedOwnerKey As String = NormalizeOwnerKey(protectedRequest.OwnerKey)

            Dim result As DRAVOLIOFloatShowResult = Nothing

            ' Because counting happens before the runtime call, the count already exists if the
            ' wrapped OnClosed fires while ShowEx is still running.
            RegisterOwnerKey(normalizedOwnerKey)

            Try
                result = _rootHost.FloatRuntimeCore.ShowEx(protectedRequest)
                If result Is Nothing Then
                    UnregisterOwnerKey(normalizedOwnerKey)
                    Return DRAVOLIOFloatShowResult.Rejected("FloatRuntime returned no show result.")
                End If
                ' A Reused result undoes this call's increment, just as a rejection does, so only
                ' newly accepted floats keep a count. For example, owner "A" at 1 shown again with
                ' CloseSameOwnerThenShow rises to 2 here, then drops back to 1 when the earlier
                ' float's wrapped OnClosed runs.
                If Not result.IsAccepted OrElse result.Status = DRAVOLIOFloatShowStatus.Reused Then
                    UnregisterOwnerKey(normalizedOwnerKey)
                End If
            Catch ex As Exception
                ' The exception is handed to the silencer helper with this method's name. The
                ' increment is then undone, and the original exception is rethrown unchanged by
                ' the bare Throw.
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowFileSystemBoundary(ex, Nothing, NameOf(ShowRequestEx))
                UnregisterOwnerKey(normalizedOwnerKey)
                Throw
            End Try

            ' A repaint is requested only when the runtime produced a handle. Rejected results
            ' skip it.
            If result.HasHandle Then
                _rootHost.RequestInvalidate()
            End If

            Return result
        End Function

        ''' <summary>
        ''' Changes the passed request in place and returns the same instance. The owner key is
        ''' normalized and OnClosed is replaced by a wrapper around the original.
        ''' </summary>
        Private Function ProtectOwnedRequest(request As DRAVOLIOFloatRequest) As DRAVOLIOFloatRequest
            If request Is Nothing Then
                Throw New ArgumentNullException(NameOf(request))
            End If

            Dim normalizedOwnerKey As String = NormalizeOwnerKey(request.OwnerKey)
            Dim originalClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = request.OnClosed

            request.OwnerKey = normalizedOwnerKey
            ' The Finally block makes the count drop even when the caller's callback throws. That
            ' exception still propagates after the release.
            request.OnClosed = Sub(args As DRAVOLIOFloatClosedEventArgs)
                                   Try
                                       If originalClosed IsNot Nothing Then originalClosed(args)
                                   Finally
                                       UnregisterOwnerKey(normalizedOwnerKey)
                                   End Try
                               End Sub

            Return request
        End Function

        ''' <summary>
        ''' A missing key reads as 0 through TryGetValue, so the first registration stores 1 and
        ''' each later one adds 1.
        ''' </summary>
        Private Sub RegisterOwnerKey(ownerKey As String)
            Dim normalizedOwnerKey As String = NormalizeOwnerKey(ownerKey)
            SyncLock _ownerGate
                Dim count As Integer = 0
                _activeOwnerKeys.TryGetValue(normalizedOwnerKey, count)
                _activeOwnerKeys(normalizedOwnerKey) = count + 1
            End SyncLock
        End Sub

        Private Sub UnregisterOwnerKey(ownerKey As String)
            Dim normalizedOwnerKey As String = NormalizeOwnerKey(ownerKey)
            SyncLock _ownerGate
                Dim count As Integer = 0
                ' An unknown key is ignored, so extra releases never drive a count below zero or
                ' add the key back. For example, a count of 2 becomes 1, and a count of 1 removes
                ' the key.
                If Not _activeOwnerKeys.TryGetValue(normalizedOwnerKey, count) Then Return
                If count <= 1 Then
                    _activeOwnerKeys.Remove(normalizedOwnerKey)
                Else
                    _activeOwnerKeys(normalizedOwnerKey) = count - 1
                End If
            End SyncLock
        End Sub

        Private Function IsActiveOwnerKey(ownerKey As String) As Boolean
            Dim normalizedOwnerKey As String = NormalizeOwnerKey(ownerKey)
            SyncLock _ownerGate
                ' True only while at least one float shown through this service under the key has
                ' not yet released its count.
                Return _activeOwnerKeys.ContainsKey(normalizedOwnerKey)
            End SyncLock
        End Function

        Private Shared Function ToCompatibilityFloatHandle(result As DRAVOLIOFloatShowResult) As DRAVOLIOFloatHandle
            ' A Nothing result gives a Nothing handle. Rejected throws with the runtime's reason,
            ' and every other status returns result.Handle, which may itself be Nothing.
            If result Is Nothing Then Return Nothing
            If result.Status = DRAVOLIOFloatShowStatus.Rejected Then
                Throw New InvalidOperationException("Float show rejected: " & result.Reason)
            End If
            Return result.Handle
        End Function

        Friend Function IsOpen(handle As DRAVOLIOFloatHandle) As Boolean
            If handle Is Nothing Then Return False
            ' A Nothing handle reports closed without asking the runtime.
            Return _rootHost.FloatRuntimeCore.IsOpen(handle)
        End Function

        Friend Sub Close(
                handle As DRAVOLIOFloatHandle,
                Optional reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic)

            ' A Nothing handle is a no-op. Otherwise the runtime closes the float and a repaint is
            ' requested.
            If handle Is Nothing Then Return
            _rootHost.FloatRuntimeCore.Close(handle, reason)
            _rootHost.RequestInvalidate()
        End Sub

        Friend Sub CloseByOwner(
                ownerKey As String,
                Optional reason As DRAVOLIOFloatCloseReason = DRAVOLIOFloatCloseReason.Programmatic)

            Dim normalizedOwnerKey As String = NormalizeOwnerKey(ownerKey)
            ' Returns without calling the runtime when this service holds no count for the key, so
            ' floats that other code showed under that key stay open.
            If Not IsActiveOwnerKey(normalizedOwnerKey) Then Return

            ' Active-owner bookkeeping is finished in the protected OnClosed callback
            ' that is replaced onto every request before it reaches FloatRuntime.
            _rootHost.FloatRuntimeCore.CloseByOwner(normalizedOwnerKey, reason)
            _rootHost.RequestInvalidate()
        End Sub

        Private Shared Function ComposeExplorerClosedCallback(
            onClosed As Action(Of DRAVOLIOFloatClosedEventArgs),
            onAccepted As Action(Of DRAVOLIOFileExplorerFloatResult),
            onCancelled As Action) As Action(Of DRAVOLIOFloatClosedEventArgs)

            ' When all three callbacks are Nothing, no callback is built, and the request ends up
            ' with only the bookkeeping wrapper from ProtectOwnedRequest.
            If onClosed Is Nothing AndAlso onAccepted Is Nothing AndAlso onCancelled Is Nothing Then Return Nothing

            Return Sub(args As DRAVOLIOFloatClosedEventArgs)
                       ' onClosed always runs first. After that, exactly one of accept or cancel
                       ' follows. Any close without an accepted DRAVOLIOFileExplorerFloatResult counts
                       ' as a cancel, including Escape and programmatic closes.
                       If onClosed IsNot Nothing Then onClosed(args)

                       ' Nothing here covers a missing argument, a close that was not accepted, a
                       ' missing result, and a result of another type. Each of these leads to
                       ' onCancelled.
                       Dim acceptedResult As DRAVOLIOFileExplorerFloatResult = TryGetAcceptedExplorerResult(args)

                       If acceptedResult IsNot Nothing Then
                           If onAccepted IsNot Nothing Then onAccepted(acceptedResult)
                       ElseIf onCancelled IsNot Nothing Then
                           onCancelled()
                       End If
                   End Sub
        End Function

        ''' <summary>
        ''' Accept requires both WasAccepted and a Result value of type DRAVOLIOFileExplorerFloatResult.
        ''' An accepted close carrying any other value type is reported as a cancel.
        ''' </summary>
        Private Shared Function TryGetAcceptedExplorerResult(args As DRAVOLIOFloatClosedEventArgs) As DRAVOLIOFileExplorerFloatResult
            If args Is Nothing Then Return Nothing
            If Not args.WasAccepted Then Return Nothing
            If args.Result Is Nothing OrElse args.Result.Value Is Nothing Then Return Nothing
            Return TryCast(args.Result.Value, DRAVOLIOFileExplorerFloatResult)
        End Function

        Private Shared Function ToClosedCallback(callback As Action) As Action(Of DRAVOLIOFloatClosedEventArgs)
            ' Returns Nothing for a Nothing callback, so callers can pass the result straight
            ' through as an optional argument.
            If callback Is Nothing Then Return Nothing

            ' The adapter drops the closed arguments and only invokes the parameterless callback.
            Return Sub(args As DRAVOLIOFloatClosedEventArgs)
                       callback()
                   End Sub
        End Function


#End Region

#Region " Helpers "

        Private Shared Function NormalizeOwnerKey(ownerKey As String) As String
            ' For example, Nothing, "" and "   " all map to the default key, and "  Shell "
            ' becomes "Shell". Comparison stays case-sensitive afterwards.
            If String.IsNullOrWhiteSpace(ownerKey) Then
                Return DefaultOwnerKey
            End If

            Return ownerKey.Trim()
        End Function

        Private Sub WireExplorerToFloat(explorer As DRAVOLIOFileExplorerView,
                                        content As DRAVOLIOFloatControlsContent,
                                        ownerKey As String,
                                        getParentHandle As Func(Of DRAVOLIOFloatHandle))

            ' Each view instance is wired once. A later request for the same view only retargets
            ' the existing handlers to its content, owner key and parent handle.
            Dim wiring As ExplorerWiring = Nothing
            ' Looks up the view's existing wiring. A new entry is added only for a view seen for
            ' the first time.
            Dim alreadyWired As Boolean = _explorerWirings.TryGetValue(explorer, wiring)
            If Not alreadyWired Then
                wiring = New ExplorerWiring()
                _explorerWirings.Add(explorer, wiring)
            End If
            ' Both new and existing wiring are retargeted before the early return, so handlers
            ' always act on the latest request's content, owner key and parent getter.
            wiring.Content = content
            wiring.OwnerKey = ownerKey
            wiring.GetParentHandle = getParentHandle
            If alreadyWired Then Return

            ' Each handler reads the wiring's fields when it fires, not the values passed to this
            ' call, so the handlers stay valid across requests for the same view.
            AddHandler explorer.CloseRequested, Sub(sender As Object, e As EventArgs)
                                                    Dim activeContent As DRAVOLIOFloatControlsContent = wiring.Content
                                                    ' After the float has closed and released the
                                                    ' wiring, Content is Nothing and the view's close
                                                    ' request is ignored. Otherwise the current float's
                                                    ' session is cancelled.
                                                    If activeContent Is Nothing Then Return
                                                    Dim session As IMASFloatSession = activeContent.Session
                                                    If session IsNot Nothing Then session.Cancel()
                                                End Sub

            AddHandler explorer.ViewModeRequested, Sub(sender As Object, e As DRAVOLIOFileExplorerViewModeRequestedEventArgs)
                                                       If e Is Nothing Then Return

                                                       ' Set before the picker request is built, so the
                                                       ' event comes back handled even when the builder
                                                       ' returns Nothing.
                                                       e.Handled = True

                                                       Dim parentHandle As DRAVOLIOFloatHandle = Nothing
                                                       If wiring.GetParentHandle IsNot Nothing Then parentHandle = wiring.GetParentHandle()

                                                       ' With the default owner key, the picker's owner is
                                                       ' "DRAVOLIO.FileExplorer.Service.ViewMode". The mode
                                                       ' the user picks is applied straight to the view
                                                       ' through SetViewMode.
                                                       Dim request As DRAVOLIOFloatRequest = DRAVOLIOFileExplorerViewModeFloatRequestBuilder.CreateRequest(
                                                           _rootHost,
                                                           wiring.OwnerKey & ".ViewMode",
                                                           e.CurrentViewMode,
                                                           e.AnchorRectPx,
                                                           parentHandle,
                                                           Sub(mode As DRAVOLIOListViewMode)
                                                               explorer.SetViewMode(mode)
                                                           End Sub,
                                                           Nothing)

                                                       If request IsNot Nothing Then
                                                           ShowRequest(request)
                                                       End If
                                                   End Sub

            AddHandler explorer.ItemContextMenuRequested, Sub(sender As Object, e As DRAVOLIOFileExplorerItemContextMenuRequestedEventArgs)
                                                              If e Is Nothing OrElse e.Item Is Nothing Then Return

                                                              ' The parent comes from the wiring's getter, so the
                                                              ' menu is a child of the float that last showed this
                                                              ' view, or has no parent before OnOpened has run.
                                                              Dim parentHandle As DRAVOLIOFloatHandle = Nothing
                                                              If wiring.GetParentHandle IsNot Nothing Then parentHandle = wiring.GetParentHandle()

                                                              Dim pendingRenameItem As DRAVOLIOFileExplorerItem = Nothing
                                                              Dim request As DRAVOLIOFloatRequest = DRAVOLIOFileExplorerItemContextMenuFloatRequestBuilder.CreateRequest(
                                                              _rootHost,
                                                              wiring.OwnerKey & ".ItemContextMenu",
                                                              e.Item,
                                                              e.AnchorRectPx,
                                                              parentHandle,
                                                                  Sub(commandId As String, item As DRAVOLIOFileExplorerItem)
                                                                      ' A Nothing command id becomes an empty string and
                                                                      ' surrounding spaces are trimmed before comparison.
                                                                      Dim normalizedCommandId As String = If(commandId, String.Empty).Trim()

                                                                      ' Rename is deferred: the item is stored and inline
                                                                      ' rename starts in the menu's closed callback, after
                                                                      ' the menu float has gone. Every other command,
                                                                      ' including an empty id, runs on the view
                                                                      ' immediately.
                                                                      If String.Equals(normalizedCommandId, "fileExplorer.item.rename", StringComparison.Ordinal) Then
                                                                          pendingRenameItem = item
                                                                          Return
                                                                      End If

                                                                      explorer.ExecuteItemContextMenuCommand(normalizedCommandId, item)
                                                                  End Sub,
                                                                  Sub(args As DRAVOLIOFloatClosedEventArgs)
                                                                      Dim itemToRename As DRAVOLIOFileExplorerItem = pendingRenameItem
                                                                      ' Cleared before use, so a later close of the menu
                                                                      ' that carried no rename command starts nothing.
                                                                      pendingRenameItem = Nothing

                                                                      If itemToRename IsNot Nothing Then
                                                                          explorer.BeginInlineRenameItem(itemToRename)
                                                                      End If
                                                                  End Sub)

                                                              If request IsNot Nothing Then
                                                                  ShowRequest(request)
                                                              End If
                                                          End Sub

            AddHandler explorer.EmptySpaceContextMenuRequested,
            Sub(sender As Object, e As DRAVOLIOFileExplorerEmptySpaceContextMenuRequestedEventArgs)
                If e Is Nothing Then Return

                Dim parentHandle As DRAVOLIOFloatHandle = Nothing
                If wiring.GetParentHandle IsNot Nothing Then parentHandle = wiring.GetParentHandle()

                ' Uses the view's CurrentFolder at the moment the request is built. Commands from
                ' the background menu go straight to the view.
                Dim request As DRAVOLIOFloatRequest = DRAVOLIOFileExplorerItemContextMenuFloatRequestBuilder.CreateBackgroundRequest(
                _rootHost,
                wiring.OwnerKey & ".FolderContextMenu",
                explorer.CurrentFolder,
                e.AnchorRectPx,
                parentHandle,
                    Sub(commandId As String)
                        explorer.ExecuteBackgroundContextMenuCommand(commandId)
                    End Sub,
                Nothing)

                If request IsNot Nothing Then
                    ShowRequest(request)
                End If
            End Sub

            AddHandler explorer.InlineRenameFailed, Sub(sender As Object, e As DRAVOLIOFileExplorerInlineRenameFailedEventArgs)
                                                        If e Is Nothing Then Return

                                                        Dim parentHandle As DRAVOLIOFloatHandle = Nothing
                                                        If wiring.GetParentHandle IsNot Nothing Then parentHandle = wiring.GetParentHandle()

                                                        ' The message falls back to "Rename failed." when it
                                                        ' is blank. ShowInlineRenameWarning applies the same
                                                        ' fallback again for callers that reach it directly.
                                                        ShowInlineRenameWarning(
                                                wiring.OwnerKey & ".Rename.Warning",
                                                If(String.IsNullOrWhiteSpace(e.Message), "Rename failed.", e.Message),
                                                parentHandle)
                                                    End Sub
        End Sub

        Private Sub ShowInlineRenameWarning(ownerKey As String, message As String, parentHandle As DRAVOLIOFloatHandle)
            ' Blank or whitespace messages are replaced, so the warning box never shows empty
            ' text.
            Dim warningMessage As String = If(String.IsNullOrWhiteSpace(message), "Rename failed.", message)

            ' With no parent handle, which happens before the explorer float opens or after its
            ' wiring is released, the root host's own warning box is shown instead of a child
            ' float.
            If parentHandle Is Nothing Then
                _rootHost.ShowWarningMessageBox(ownerKey, warningMessage, "Rename", "", Nothing)
                Return
            End If

            Dim request As DRAVOLIOFloatRequest = _rootHost.CreateMessageBoxFloatRequest(
                ownerKey,
                Components.MessageBoxRequestFactory.Warning(warningMessage, "Rename", ""),
                Nothing,
                DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                Nothing,
                Nothing,
                Nothing)

            ' A Nothing request from the host factory means no warning is shown and nothing is
            ' thrown.
            If request Is Nothing Then Return

            ' Attaches the warning to the explorer float as a popup on the system-critical layer
            ' with no shield, then shows it through the owner-counting path.
            request.ParentHandle = parentHandle
            request.RequestedScope = DRAVOLIOFloatScope.ParentFloat
            request.RequestedSlot = DRAVOLIOFloatSlot.Popup
            request.RequestedLayer = DRAVOLIOFloatLayerLevel.SystemCritical
            request.Shield = DRAVOLIOFloatShieldOptions.None
            ShowRequest(request)
        End Sub

        ''' <summary>
        ''' Clears the target only when the closing float's content is still the current target. For
        ''' example, if a view is shown as C1 and then as C2, C1 closing later finds C2 in place and
        ''' changes nothing. OwnerKey is kept, and the handlers stay attached to the view.
        ''' </summary>
        Private Sub ReleaseExplorerWiring(explorer As DRAVOLIOFileExplorerView, content As DRAVOLIOFloatControlsContent)
            Dim wiring As ExplorerWiring = Nothing
            If Not _explorerWirings.TryGetValue(explorer, wiring) Then Return
            If wiring.Content IsNot content Then Return
            wiring.Content = Nothing
            wiring.GetParentHandle = Nothing
        End Sub

        ''' <summary>
        ''' Shared mutable target captured by all five handler closures of one view. Its fields are
        ''' overwritten on each request and cleared on close.
        ''' </summary>
        Private NotInheritable Class ExplorerWiring
            ''' <summary>
            ''' Nothing while no float for the view is open. CloseRequested checks it before
            ''' cancelling.
            ''' </summary>
            Friend Content As DRAVOLIOFloatControlsContent
            ''' <summary>
            ''' Base key for child floats. The handlers append ".ViewMode", ".ItemContextMenu",
            ''' ".FolderContextMenu" or ".Rename.Warning" to it.
            ''' </summary>
            Friend OwnerKey As String
            ''' <summary>
            ''' Returns the explorer float's handle once it has opened. It is Nothing after release,
            ''' which sends rename warnings to the host message box.
            ''' </summary>
            Friend GetParentHandle As Func(Of DRAVOLIOFloatHandle)
        End Class

#End Region

    End Class

End Namespace
