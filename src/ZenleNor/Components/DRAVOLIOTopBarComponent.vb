' Wraps a TopBarEngine that paints and hit-tests a custom title bar, and adds the host-facing
' wiring around it: a fluent setup API, attachment to a WinForms Form through a native window
' adapter, and a dropdown menu shown through a float runtime. The host drives Render and the
' pointer methods. Render caches the latest theme context and bar rectangle, and the menu popup
' later uses both, so a menu click does nothing until one Render has run and FloatRuntime and
' MenuModel are set. Menu command ids are first matched against the standard window commands and
' otherwise raised as MenuCommandInvoked. Dispose runs once and tears down in a fixed order, with
' each step isolated from the others.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Diagnostics.CodeAnalysis
Imports System.Reflection
Imports System.Windows.Forms
Imports SkiaSharp
Imports ZenleNor.Architecture
Imports ZenleNor.Components
Imports ZenleNor.Components.DropDownMenu
Imports ZenleNor.Diagnostics
Imports ZenleNor.FloatRuntime
Imports ZenleNor.General
Imports ZenleNor.Rendering
Imports ZenleNor.Theming

Namespace ZenleNor.Components
Public NotInheritable Class DRAVOLIOTopBarComponent
    Implements IDisposable, IMASArchitecturalComponent, ITopBarHostActions, ITopBarInvalidator

    ''' <summary>
    ''' Resolved once for the type, on its first use; an exception thrown by the resolver surfaces
    ''' there as a TypeInitializationException.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
    DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOTopBarComponent))

    Private ReadOnly _primitives As DRAVOLIOVisualPrimitivesPainter
    Private ReadOnly _engine As TopBarEngine
    ''' <summary>
    ''' Nothing while no form is attached. AttachWindow replaces it and DetachWindow disposes it;
    ''' every drag and window command checks it before use.
    ''' </summary>
    Private _windowAdapter As TopBarNativeWindowAdapter

    ''' <summary>
    ''' Setting this through FloatRuntime also drops the popup service, because the service is built
    ''' around one specific runtime instance.
    ''' </summary>
    Private _floatRuntime As DRAVOLIOFloatRuntime

    Private _menuModel As DRAVOLIODropDownMenuModel
    Private _contextProvider As Func(Of JalriRexContext)
    ''' <summary>
    ''' The context from the last successful Render. OnMenuButtonClicked requires it, and
    ''' ResolveMenuContext falls back to it when the provider gives nothing.
    ''' </summary>
    Private _lastCtx As JalriRexContext
    ''' <summary>
    ''' Stays Empty until the first Render and is reset to Empty by Dispose.
    ''' ResolveFloatViewportBoundsPx derives the popup bounds from it.
    ''' </summary>
    Private _lastBarRectPx As SKRect = SKRect.Empty
    ''' <summary>
    ''' Built lazily on the first menu click, with its Closed handler attached at that point. It is
    ''' released when the runtime changes or on Dispose.
    ''' </summary>
    Private _menuPopup As DropDownMenuPopupService
    ''' <summary>
    ''' Set at the very start of Dispose. Almost every entry point checks it and turns into a no-op
    ''' afterwards.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' Raised when the top bar needs to be repainted.
    ''' Internal-only because the host contract is owned by Host/Workflow code.
    ''' </summary>
    Friend Event RequestInvalidate As EventHandler

    ''' <summary>
    ''' Raised when a user-defined menu command is invoked.
    ''' Standard window commands are NOT raised here.
    ''' </summary>
    Public Event MenuCommandInvoked As EventHandler(Of DRAVOLIOTopBarCommandEventArgs)

    ''' <summary>
    ''' Raised when a standard title-bar window command is invoked.
    ''' </summary>
    Public Event WindowCommandInvoked As EventHandler(Of DRAVOLIOTopBarWindowCommandEventArgs)

    Public Sub New()
        _primitives = New DRAVOLIOVisualPrimitivesPainter()
        ' The engine receives Me both as host actions and as invalidator, so its drag and repaint
        ' requests come back through the ITopBarHostActions and ITopBarInvalidator implementations
        ' below.
        _engine = New TopBarEngine(_primitives, Me, Me)
        AddHandler _engine.MenuButtonClicked, AddressOf OnMenuButtonClicked
    End Sub

    ' ── Custom Designer properties ─────────────────────────────────────────
    Public Property EnableNativeWindowDrag As Boolean = True
    Public Property EnableStandardWindowCommands As Boolean = True

    ' ── Host wiring / lifecycle properties ────────────────────────────────
    Friend Property FloatRuntime As DRAVOLIOFloatRuntime
        Get
            Return _floatRuntime
        End Get
        Set(value As DRAVOLIOFloatRuntime)
            ' Assigning the same instance again is a no-op, so an open menu is not closed
            ' needlessly.
            If ReferenceEquals(_floatRuntime, value) Then Return

            ' The open popup is closed through the old service first. Only then is the service
            ' dropped, so that EnsureMenuPopupService rebuilds it against the new runtime on the
            ' next click.
            CloseMenuFloat()
            ReleaseMenuPopupService()
            _floatRuntime = value
        End Set
    End Property

    Friend ReadOnly Property AttachedForm As Form
        Get
            ' Returns Nothing while detached.
            Return If(_windowAdapter Is Nothing, Nothing, _windowAdapter.Form)
        End Get
    End Property

    Public Property Title As String
        Get
            Return _engine.Title
        End Get
        Set(value As String)
            _engine.Title = value
        End Set
    End Property

    Public Property ShowLogo As Boolean
        Get
            Return _engine.ShowLogo
        End Get
        Set(value As Boolean)
            _engine.ShowLogo = value
        End Set
    End Property

    Public Property MenuModel As DRAVOLIODropDownMenuModel
        Get
            Return _menuModel
        End Get
        Set(value As DRAVOLIODropDownMenuModel)
            ' Any menu that is open still shows the previous model, so it is closed and the bar is
            ' repainted.
            _menuModel = value
            CloseMenuFloat()
            Invalidate()
        End Set
    End Property

    Public Property SurfaceMaterial As String
        Get
            Return _engine.SurfaceMaterialKey
        End Get
        Set(value As String)
            _engine.SurfaceMaterialKey = value
        End Set
    End Property

    Public Shared Function Create() As DRAVOLIOTopBarComponent
        Return New DRAVOLIOTopBarComponent()
    End Function

    ''' <summary>
    ''' Both flags already default to True; they are set explicitly here anyway, so the intent stays
    ''' visible.
    ''' </summary>
    Friend Shared Function [Default]() As DRAVOLIOTopBarComponent
        Return Create().
            WithNativeWindowDrag(True).
            WithStandardWindowCommands(True)
    End Function

    Public Function WithTitle(text As String) As DRAVOLIOTopBarComponent
        ' Nothing is stored as an empty string. A blank title lets AttachWindow fill in the form's
        ' caption later.
        Title = If(text Is Nothing, String.Empty, text)
        Return Me
    End Function

    Public Function WithLogo(Optional visible As Boolean = True) As DRAVOLIOTopBarComponent
        ShowLogo = visible
        Return Me
    End Function

    Public Function WithSurfaceMaterial(materialKey As String) As DRAVOLIOTopBarComponent
        Me.SurfaceMaterial = materialKey
        Return Me
    End Function

    Public Function WithoutLogo() As DRAVOLIOTopBarComponent
        ShowLogo = False
        Return Me
    End Function

    Friend Function WithFloatRuntime(runtime As DRAVOLIOFloatRuntime) As DRAVOLIOTopBarComponent
        Me.FloatRuntime = runtime
        Return Me
    End Function

    Friend Sub SetThemeContextProvider(provider As Func(Of JalriRexContext))
        _contextProvider = provider
    End Sub

    Public Function WithMenu(model As DRAVOLIODropDownMenuModel) As DRAVOLIOTopBarComponent
        MenuModel = model
        Return Me
    End Function

    Public Function WithMenu(configure As Action(Of DRAVOLIODropDownMenuBuilder)) As DRAVOLIOTopBarComponent
        ' A Nothing configure action clears the menu instead of building an empty one.
        If configure Is Nothing Then
            MenuModel = Nothing
            Return Me
        End If

        ' The builder comes from Default, the callback mutates it, and Build produces the model.
        ' Assigning that model closes any open menu.
        Dim builder As DRAVOLIODropDownMenuBuilder = DRAVOLIODropDownMenuBuilder.Default()
        configure(builder)
        MenuModel = builder.Build()
        Return Me
    End Function

    Public Function WithNativeWindowDrag(Optional enabled As Boolean = True) As DRAVOLIOTopBarComponent
        EnableNativeWindowDrag = enabled
        Return Me
    End Function

    Public Function WithoutNativeWindowDrag() As DRAVOLIOTopBarComponent
        EnableNativeWindowDrag = False
        Return Me
    End Function

    Public Function WithStandardWindowCommands(Optional enabled As Boolean = True) As DRAVOLIOTopBarComponent
        EnableStandardWindowCommands = enabled
        Return Me
    End Function

    Public Function WithoutStandardWindowCommands() As DRAVOLIOTopBarComponent
        EnableStandardWindowCommands = False
        Return Me
    End Function

    Friend Function AttachToWindow(form As Form) As DRAVOLIOTopBarComponent
        AttachWindow(form)
        Return Me
    End Function

    Friend Function DetachFromWindow() As DRAVOLIOTopBarComponent
        DetachWindow()
        Return Me
    End Function

    Friend Function SyncTitle() As DRAVOLIOTopBarComponent
        SyncTitleFromAttachedWindow()
        Return Me
    End Function

    Public Function WithMenuLottie(asm As Assembly, resourceName As String) As DRAVOLIOTopBarComponent
        ConfigureMenuLottie(asm, resourceName)
        Return Me
    End Function

    Friend Function OnRequestInvalidate(handler As EventHandler) As DRAVOLIOTopBarComponent
        ' Nothing handlers are ignored. Each call adds one more subscription.
        If handler IsNot Nothing Then AddHandler RequestInvalidate, handler
        Return Me
    End Function

    Friend Function OnMenuCommandInvoked(handler As EventHandler(Of DRAVOLIOTopBarCommandEventArgs)) As DRAVOLIOTopBarComponent
        If handler IsNot Nothing Then AddHandler MenuCommandInvoked, handler
        Return Me
    End Function

    Friend Function OnMenuCommandInvoked(action As Action(Of DRAVOLIOTopBarComponent, String)) As DRAVOLIOTopBarComponent
        If action Is Nothing Then Return Me

        ' The lambda passes Me instead of the raw sender and skips Nothing event args.
        AddHandler MenuCommandInvoked,
            Sub(sender, e)
                If e IsNot Nothing Then action(Me, e.CommandId)
            End Sub
        Return Me
    End Function

    Friend Function OnWindowCommandInvoked(handler As EventHandler(Of DRAVOLIOTopBarWindowCommandEventArgs)) As DRAVOLIOTopBarComponent
        If handler IsNot Nothing Then AddHandler WindowCommandInvoked, handler
        Return Me
    End Function

    Friend Function OnWindowCommandInvoked(action As Action(Of DRAVOLIOTopBarComponent, DRAVOLIOTopBarWindowCommand)) As DRAVOLIOTopBarComponent
        If action Is Nothing Then Return Me

        AddHandler WindowCommandInvoked,
            Sub(sender, e)
                If e IsNot Nothing Then action(Me, e.Command)
            End Sub
        Return Me
    End Function

    ' ── Public API consumed by the Host ───────────────────────────────────
    Friend Sub AttachWindow(form As Form)
        ' On a disposed component the call returns silently, even for a Nothing form, because this
        ' check runs before the argument check.
        If _disposed Then Return
        If form Is Nothing Then Throw New ArgumentNullException(NameOf(form))

        ' Any previous adapter is disposed first, so reattaching even the same form gives it a
        ' fresh adapter.
        DetachWindow()

        _windowAdapter = New TopBarNativeWindowAdapter(form)
        _engine.HostActions = Me

        ' The form's caption is used only when the title is blank. For example, "Editor" stays,
        ' while "  " is replaced by form.Text.
        If String.IsNullOrWhiteSpace(Title) Then
            Title = form.Text
        End If
    End Sub

    Friend Sub DetachWindow()
        If _windowAdapter IsNot Nothing Then
            Try
                _windowAdapter.Dispose()
            Catch ex As Exception
                ' A failure while disposing the adapter is swallowed, and the field is still
                ' cleared, so the component always ends up detached.
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(DetachWindow))
            End Try

            _windowAdapter = Nothing
        End If
    End Sub

    Friend Sub SyncTitleFromAttachedWindow()
        If _disposed OrElse _windowAdapter Is Nothing Then Return

        Try
            ' If reading the caption throws, the exception is swallowed and the previous title
            ' stays.
            Title = _windowAdapter.Form.Text
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(SyncTitleFromAttachedWindow))
        End Try
    End Sub

    Friend Sub Render(canvas As SKCanvas, ctx As JalriRexContext, barRectPx As SKRect, timeSeconds As Single)
        ' A Nothing canvas or context skips the frame entirely, so the cached context and
        ' rectangle keep their earlier values.
        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
        ' The cache is written before the engine renders, so it is updated even if engine
        ' rendering throws.
        _lastCtx = ctx
        _lastBarRectPx = barRectPx
        _engine.Render(canvas, ctx, barRectPx, timeSeconds)
    End Sub

    Friend Sub PointerMove(ptPx As SKPoint)
        If _disposed Then Return
        _engine.PointerMove(ptPx)
    End Sub

    Friend Function PointerDown(ptPx As SKPoint, Optional screenPt As SKPoint? = Nothing) As Boolean
        If _disposed Then Return False
        ' Returns False once disposed; otherwise the engine's result is passed through unchanged.
        Return _engine.PointerDown(ptPx, screenPt)
    End Function

    Friend Sub PointerUp(ptPx As SKPoint, Optional screenPt As SKPoint? = Nothing)
        If _disposed Then Return
        _engine.PointerUp(ptPx, screenPt)
    End Sub

    Friend Sub PointerLeave()
        If _disposed Then Return
        _engine.PointerLeave()
    End Sub

    Friend Sub PointerMoveScreen(screenPt As SKPoint)
        If _disposed Then Return
        _engine.PointerMoveScreen(screenPt)
    End Sub

    Friend Function WantsCaptureAt(ptPx As SKPoint) As Boolean
        If _disposed Then Return False
        Return _engine.WantsCaptureAt(ptPx)
    End Function

    Friend Sub ConfigureMenuLottie(asm As Assembly, resourceName As String)
        If _disposed Then Return
        _engine.ConfigureMenuLottie(asm, resourceName)
    End Sub

    ' ── Menu floating runtime wiring ──────────────────────────────────────
    Private Sub OnMenuButtonClicked(sender As Object, e As TopBarMenuButtonClickEventArgs)
        ' The click is ignored unless a runtime exists, a context has been rendered, and the model
        ' has a root. The button then simply gets no popup.
        If _disposed OrElse e Is Nothing OrElse _floatRuntime Is Nothing OrElse _lastCtx Is Nothing OrElse _menuModel Is Nothing OrElse _menuModel.Root Is Nothing Then Return

        Dim popup As DropDownMenuPopupService = EnsureMenuPopupService()
        If popup Is Nothing Then Return

        ' A click while the popup is open acts as a toggle: it closes the menu instead of opening
        ' another one.
        If popup.HasActivePopupVisual Then
            CloseMenuFloat()
            Return
        End If

        Dim anchorRectPx As SKRect = e.ButtonRectPx
        ' When the engine reports no button rectangle, the whole bar rectangle becomes the anchor.
        If anchorRectPx.IsEmpty Then anchorRectPx = e.BarRectPx

        Try
            ' ExecuteMenuCommand is handed over as the callback, so choosing an item routes
            ' through the standard-command check below.
            popup.Show(anchorRectPx, _menuModel, AddressOf ExecuteMenuCommand, CreateTopBarMenuPresentation())
            ' The open look mirrors what Show actually produced. If no popup visual appeared, the
            ' button stays closed.
            _engine.SetMenuButtonOpenVisual(popup.HasActivePopupVisual)
            Invalidate()
        Catch ex As Exception
            ' Input-boundary isolation: a failed popup show must not poison host pointer handling.
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(OnMenuButtonClicked))
            ' After a failed Show the button is forced back to closed, so it does not look stuck
            ' open.
            _engine.SetMenuButtonOpenVisual(False)
            Invalidate()
        End Try
    End Sub

    Private Function EnsureMenuPopupService() As DropDownMenuPopupService
        If _disposed Then Return Nothing
        If _floatRuntime Is Nothing Then Return Nothing

        If _menuPopup Is Nothing Then
            ' Context and viewport bounds are passed as callbacks, not values, so they are
            ' resolved each time the popup needs them instead of being frozen at creation.
            _menuPopup = New DropDownMenuPopupService(_floatRuntime, AddressOf ResolveMenuContext, AddressOf ResolveFloatViewportBoundsPx, "DRAVOLIO.TopBar.Menu", "DRAVOLIO.DropDownMenu")
            ' This handler resets the button visual whenever the service reports that the popup
            ' closed, whatever route closed it.
            AddHandler _menuPopup.Closed, AddressOf OnMenuPopupClosed
        End If

        Return _menuPopup
    End Function

    Private Function ResolveMenuContext() As JalriRexContext
        ' The provider is preferred. If it throws or returns Nothing, the context cached by Render
        ' is used instead.
        If _contextProvider IsNot Nothing Then
            Try
                Dim provided As JalriRexContext = _contextProvider.Invoke()
                If provided IsNot Nothing Then Return provided
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(ResolveMenuContext))
            End Try
        End If

        Return _lastCtx
    End Function

    Private Function ResolveFloatViewportBoundsPx() As SKRect
        Dim ctx As JalriRexContext = ResolveMenuContext()
        If ctx Is Nothing Then Return SKRect.Empty

        ' The DPI goes through PixelSnap.SafeDpi before bounds are computed. The bar rectangle is
        ' always the cached one, even when the context came from the provider.
        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
        Return BuildSafeFloatInputBounds(_lastBarRectPx, dpi)
    End Function

    Private Shared Function CreateTopBarMenuPresentation() As DRAVOLIOFloatPresentation
        Return DRAVOLIOFloatPresentationProfiles.AnchoredDropDownMenu()
    End Function

    Private Shared Function BuildSafeFloatInputBounds(barRectPx As SKRect, dpi As Single) As SKRect
        Return DRAVOLIOTopBarChromePolicy.BuildSafeFloatInputBounds(barRectPx, dpi)
    End Function

    Private Sub ReleaseMenuPopupService()
        ' Only unhooks the handler and drops the reference; it does not close an open popup. Both
        ' callers close the popup first.
        If _menuPopup IsNot Nothing Then
            Try
                RemoveHandler _menuPopup.Closed, AddressOf OnMenuPopupClosed
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(ReleaseMenuPopupService))
            End Try
            _menuPopup = Nothing
        End If
    End Sub

    Private Sub CloseMenuFloat()
        Try
            ' When a popup is open, Close is called and the service's Closed event resets the
            ' button. Otherwise, including when Close throws, the reset is done directly below.
            If _menuPopup IsNot Nothing AndAlso _menuPopup.HasActivePopupVisual Then
                _menuPopup.Close()
                Return
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(CloseMenuFloat))
        End Try

        ' Reached when there is no service, nothing is open, or Close failed, so the button visual
        ' is reset in every case.
        OnMenuPopupClosed(Me, EventArgs.Empty)
    End Sub

    Private Sub OnMenuPopupClosed(sender As Object, e As EventArgs)
        ' After disposal this does nothing, so the CloseMenuFloat call inside Dispose changes no
        ' engine state.
        If _disposed Then Return
        _engine.SetMenuButtonOpenVisual(False)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Requests a redraw from the host.
    ''' Uses a null check to prevent runtime crash if no subscriber is attached.
    ''' </summary>
    Friend Sub Invalidate()
        ' The wrapper lets a subscriber's exception be swallowed here instead of reaching the
        ' engine or the host.
        RaiseRequestInvalidateSafe()
    End Sub

    Private Sub ITopBarInvalidator_Invalidate() Implements ITopBarInvalidator.Invalidate
        Me.Invalidate()
    End Sub

    Friend Sub BeginDrag(screenPt As SKPoint)
        If _disposed Then Return
        ' Each drag call checks disposal, then the drag flag, then attachment. Turning the flag
        ' off in the middle of a drag therefore stops later DragTo and EndDrag calls from reaching
        ' the adapter.
        If Not EnableNativeWindowDrag Then Return
        If _windowAdapter Is Nothing Then Return

        Try
            _windowAdapter.BeginDrag(screenPt)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(BeginDrag))
        End Try
    End Sub

    Private Sub ITopBarHostActions_BeginDrag(screenPt As SKPoint) Implements ITopBarHostActions.BeginDrag
        Me.BeginDrag(screenPt)
    End Sub

    Friend Sub DragTo(screenPt As SKPoint)
        If _disposed Then Return
        If Not EnableNativeWindowDrag Then Return
        If _windowAdapter Is Nothing Then Return

        Try
            _windowAdapter.DragTo(screenPt)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(DragTo))
        End Try
    End Sub

    Private Sub ITopBarHostActions_DragTo(screenPt As SKPoint) Implements ITopBarHostActions.DragTo
        Me.DragTo(screenPt)
    End Sub

    Friend Sub EndDrag()
        If _disposed Then Return
        If Not EnableNativeWindowDrag Then Return
        If _windowAdapter Is Nothing Then Return

        Try
            _windowAdapter.EndDrag()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowInputBoundary(ex, Nothing, NameOf(EndDrag))
        End Try
    End Sub

    Private Sub ITopBarHostActions_EndDrag() Implements ITopBarHostActions.EndDrag
        Me.EndDrag()
    End Sub

    Private Sub ExecuteMenuCommand(commandId As String)
        ' Nothing becomes empty and whitespace is trimmed, so an id of "  " is ignored.
        Dim normalized As String = If(commandId, String.Empty).Trim()
        If normalized.Length = 0 Then Return

        ' The button is shown closed before dispatch. No repaint is requested here; the popup's
        ' own close path triggers one through OnMenuPopupClosed.
        _engine.SetMenuButtonOpenVisual(False)

        ' A recognised standard command is consumed here and never raised as MenuCommandInvoked.
        If TryExecuteStandardWindowCommand(normalized) Then Return
        RaiseMenuCommandInvokedSafe(normalized)
    End Sub

    Private Sub RaiseRequestInvalidateSafe()
        Try
            ' If one subscriber throws, the remaining subscribers for this raise are skipped, but
            ' the exception is logged as diagnostic-only and never propagates.
            RaiseEvent RequestInvalidate(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOTopBarComponent.RequestInvalidate", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                 NameOf(RaiseRequestInvalidateSafe))
        End Try
    End Sub

    Private Sub RaiseMenuCommandInvokedSafe(commandKey As String)
        Try
            RaiseEvent MenuCommandInvoked(Me, New DRAVOLIOTopBarCommandEventArgs(commandKey))
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOTopBarComponent.MenuCommandInvoked", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                 NameOf(RaiseMenuCommandInvokedSafe))
        End Try
    End Sub

    Private Sub RaiseWindowCommandInvokedSafe(command As DRAVOLIOTopBarWindowCommand)
        Try
            RaiseEvent WindowCommandInvoked(Me, New DRAVOLIOTopBarWindowCommandEventArgs(command))
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOTopBarComponent.WindowCommandInvoked", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                 NameOf(RaiseWindowCommandInvokedSafe))
        End Try
    End Sub

    ''' <summary>
    ''' Handles standard window command execution and event propagation.
    ''' Returns True if the command was handled (raised or executed).
    ''' </summary>
    Private Function TryExecuteStandardWindowCommand(commandId As String) As Boolean
        ' When disabled, the id is not matched at all, so even a standard command's id goes out as
        ' an ordinary MenuCommandInvoked.
        If Not EnableStandardWindowCommands Then Return False

        Dim command As DRAVOLIOTopBarWindowCommand? = DRAVOLIOTopBarChromePolicy.ResolveStandardWindowCommand(commandId)

        ' An id that the policy does not recognise falls through to the user menu event.
        If command Is Nothing Then
            Return False
        End If

        ' ── Raise the public event BEFORE executing native logic ───────────
        ' This allows the developer to hook custom recording or cleanup logic
        ' based on the specific window command intent.
        RaiseWindowCommandInvokedSafe(command.Value)

        ' ── Execute internal native window logic ──────────────────────────
        If _windowAdapter IsNot Nothing Then
            ' WindowCommandInvoked has already been raised at this point, even with no form
            ' attached. In that case the native action is skipped, but True is still returned.
            Select Case command.Value
                Case DRAVOLIOTopBarWindowCommand.Minimize
                    _windowAdapter.Minimize()

                Case DRAVOLIOTopBarWindowCommand.ToggleMaximizeRestore
                    _windowAdapter.ToggleMaximizeRestore()

                Case DRAVOLIOTopBarWindowCommand.CloseWindow
                    _windowAdapter.CloseWindow()
            End Select
        End If

        Return True
    End Function

    Friend Function CreateTopBarReadinessManifest() As DRAVOLIOTopBarReadinessManifest
        Return DRAVOLIOTopBarReadinessManifest.CreateCurrent()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        ' Set before any teardown, so that callbacks fired during teardown, such as
        ' OnMenuPopupClosed, become no-ops.
        _disposed = True

        Try
            ' The engine is unhooked first, so it cannot trigger menu opening while the other
            ' parts are being torn down.
            RemoveHandler _engine.MenuButtonClicked, AddressOf OnMenuButtonClicked
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
        End Try

        Try
            ' The same order as the FloatRuntime setter: close through the service, then release
            ' it.
            CloseMenuFloat()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
        End Try

        Try
            ReleaseMenuPopupService()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
        End Try

        Try
            DetachWindow()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
        End Try

        Try
            ' The engine is disposed before the primitives painter, because it was constructed on
            ' top of that painter.
            _engine.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
        End Try

        Try
            _primitives.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, NameOf(Dispose))
        End Try

        ' Clear shared/frequently changing references deterministically.
        _floatRuntime = Nothing
        ' Dropping these references leaves every later entry point with nothing to act on, beyond
        ' the _disposed guard.
        _menuModel = Nothing
        _menuPopup = Nothing
        _contextProvider = Nothing
        _lastCtx = Nothing
        ' Back to the pre-render state, matching the field's initial value.
        _lastBarRectPx = SKRect.Empty
    End Sub

End Class
End Namespace
