' Draws and handles input for a window top bar by wrapping a TopBarEngine, passing it the host's
' pointer events and caching the theme context and bar rectangle from each Render call. When the
' engine reports a menu-button click, it creates a DropDownMenuPopupService on the float runtime
' if needed, shows the current menu model, and sends each chosen command id either to built-in
' window commands on the attached form or to MenuCommandInvoked. The engine calls back through
' ITopBarHostActions for native window dragging and through ITopBarInvalidator for repaints, which
' reach the host as RequestInvalidate. A menu opens only after Render has run with a context, a
' float runtime is set and the model has a root. Fluent With/On methods configure the component,
' and Dispose tears it down step by step.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Windows.Forms
Imports System.Reflection
Imports SkiaSharp

Imports JalriRex.Architecture
Imports JalriRex.Components.DropDownMenu
Imports JalriRex.Rendering
Imports JalriRex.Theming
Imports JalriRex.FloatRuntime
Imports JalriRex.Diagnostics
Imports JalriRex.General

Namespace JalriRex.Components
Public NotInheritable Class TopBarComponent
    Implements IDisposable
    Implements IMASArchitecturalComponent
    Implements ITopBarHostActions
    Implements ITopBarInvalidator

    ''' <summary>
    ''' Resolved once for the type when it is first used, and shared by every instance.
    ''' </summary>
    Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(TopBarComponent))

    ''' <summary>
    ''' Owned by this component: it is handed to the engine in the constructor and disposed after
    ''' the engine in Dispose, because the engine draws with it.
    ''' </summary>
    Private ReadOnly _primitives As SurfacePrimitivesPainter
    Private ReadOnly _engine As TopBarEngine

    ''' <summary>
    ''' Created by AttachWindow. While it is Nothing, drag callbacks do nothing and standard window
    ''' commands only raise their event.
    ''' </summary>
    Private _windowAdapter As TopBarNativeWindowAdapter
    ''' <summary>
    ''' Needed to open menus; while it is Nothing, menu-button clicks are ignored.
    ''' </summary>
    Private _floatRuntime As DRAVOLIOFloatRuntime
    Private _menuModel As DropDownMenuModel
    ''' <summary>
    ''' Optional source of the menu's theme context. ResolveMenuContext prefers it over the context
    ''' cached from Render.
    ''' </summary>
    Private _contextProvider As Func(Of ThemeContext)
    ''' <summary>
    ''' Both values are cached by Render. The context gates menu opening and is the fallback menu
    ''' context; the rectangle anchors the float viewport bounds.
    ''' </summary>
    Private _lastCtx As ThemeContext
    Private _lastBarRectPx As SKRect = SKRect.Empty
    ''' <summary>
    ''' Created on the first menu click and bound to the float runtime that was current at that
    ''' time.
    ''' </summary>
    Private _menuPopup As DropDownMenuPopupService
    Private _disposed As Boolean

    ''' <summary>
    ''' Raised through Invalidate; exceptions thrown by handlers are swallowed.
    ''' </summary>
    Public Event RequestInvalidate As EventHandler
    Public Event MenuCommandInvoked As EventHandler(Of TopBarCommandEventArgs)
    Public Event WindowCommandInvoked As EventHandler(Of TopBarWindowCommandEventArgs)

    Public Property EnableNativeWindowDrag As Boolean = True
    Public Property EnableStandardWindowCommands As Boolean = True

    ''' <summary>
    ''' Switching to a different runtime closes any open menu and drops the popup service bound to
    ''' the old runtime, so the next click builds a new service on the new runtime. Assigning the
    ''' same instance changes nothing.
    ''' </summary>
    Friend Property FloatRuntime As DRAVOLIOFloatRuntime
        Get
            Return _floatRuntime
        End Get
        Set(value As DRAVOLIOFloatRuntime)
            If Not ReferenceEquals(_floatRuntime, value) Then
                CloseMenuFloat()
                ReleaseMenuPopupService()
                _floatRuntime = value
            End If
        End Set
    End Property

    Public ReadOnly Property AttachedForm As Form
        Get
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

    ''' <summary>
    ''' The setter closes the menu even when the same model is assigned again, so the new model
    ''' shows on the next click rather than in an already open popup.
    ''' </summary>
    Public Property MenuModel As DropDownMenuModel
        Get
            Return _menuModel
        End Get
        Set(value As DropDownMenuModel)
            _menuModel = value
            CloseMenuFloat()
            Invalidate()
        End Set
    End Property

    Public Sub New()
        _primitives = New SurfacePrimitivesPainter()
        _engine = New TopBarEngine(_primitives, Me, Me)
        ' This subscription is the only path by which menu clicks reach this class; Dispose
        ' removes it first.
        AddHandler _engine.MenuButtonClicked, AddressOf OnMenuButtonClicked
    End Sub

    Public Shared Function Create() As TopBarComponent
        Return New TopBarComponent()
    End Function

    ''' <summary>
    ''' Produces the same flags as the property defaults, but sets both explicitly.
    ''' </summary>
    Public Shared Function [Default]() As TopBarComponent
        Return Create().
               WithNativeWindowDrag().
               WithStandardWindowCommands()
    End Function

    Public Function WithTitle(text As String) As TopBarComponent
        ' A Nothing title is stored as an empty string.
        Title = If(text, String.Empty)
        Return Me
    End Function

    Public Function WithLogo(Optional visible As Boolean = True) As TopBarComponent
        ShowLogo = visible
        Return Me
    End Function

    Public Function WithoutLogo() As TopBarComponent
        ShowLogo = False
        Return Me
    End Function

    Friend Function WithFloatRuntime(runtime As DRAVOLIOFloatRuntime) As TopBarComponent
        FloatRuntime = runtime
        Return Me
    End Function

    Friend Sub SetThemeContextProvider(provider As Func(Of ThemeContext))
        _contextProvider = provider
    End Sub

    Public Function WithMenu(model As DropDownMenuModel) As TopBarComponent
        MenuModel = model
        Return Me
    End Function

    ''' <summary>
    ''' A Nothing delegate clears the menu. MenuModel is assigned only after Build returns, so an
    ''' exception thrown by configure or Build propagates and leaves the current model in place.
    ''' </summary>
    Public Function WithMenu(configure As Action(Of DropDownMenuBuilder)) As TopBarComponent
        If configure Is Nothing Then
            MenuModel = Nothing
            Return Me
        End If

        Dim builder As DropDownMenuBuilder = DropDownMenuBuilder.Default()
        configure(builder)
        MenuModel = builder.Build()
        Return Me
    End Function

    Public Function WithNativeWindowDrag(Optional enabled As Boolean = True) As TopBarComponent
        EnableNativeWindowDrag = enabled
        Return Me
    End Function

    Public Function WithoutNativeWindowDrag() As TopBarComponent
        EnableNativeWindowDrag = False
        Return Me
    End Function

    Public Function WithStandardWindowCommands(Optional enabled As Boolean = True) As TopBarComponent
        EnableStandardWindowCommands = enabled
        Return Me
    End Function

    Public Function WithoutStandardWindowCommands() As TopBarComponent
        EnableStandardWindowCommands = False
        Return Me
    End Function

    Public Function AttachToWindow(form As Form) As TopBarComponent
        AttachWindow(form)
        Return Me
    End Function

    Public Function DetachFromWindow() As TopBarComponent
        DetachWindow()
        Return Me
    End Function

    Public Function SyncTitle() As TopBarComponent
        SyncTitleFromAttachedWindow()
        Return Me
    End Function

    Public Function WithMenuLottie(asm As Assembly, resourceName As String) As TopBarComponent
        ConfigureMenuLottie(asm, resourceName)
        Return Me
    End Function

    ''' <summary>
    ''' Nothing is ignored. These helpers only ever add handlers and offer no way to remove them.
    ''' </summary>
    Public Function OnRequestInvalidate(handler As EventHandler) As TopBarComponent
        If handler IsNot Nothing Then
            AddHandler RequestInvalidate, handler
        End If
        Return Me
    End Function

    Public Function OnMenuCommandInvoked(handler As EventHandler(Of TopBarCommandEventArgs)) As TopBarComponent
        If handler IsNot Nothing Then
            AddHandler MenuCommandInvoked, handler
        End If
        Return Me
    End Function

    ''' <summary>
    ''' The wrapping lambda is not kept anywhere, so it cannot be unsubscribed later. It passes this
    ''' component, not the sender, and skips events with no arguments.
    ''' </summary>
    Public Function OnMenuCommandInvoked(action As Action(Of TopBarComponent, String)) As TopBarComponent
        If action Is Nothing Then Return Me
        AddHandler MenuCommandInvoked,
        Sub(sender As Object, e As TopBarCommandEventArgs)
            If e Is Nothing Then Return
            action(Me, e.CommandId)
        End Sub
        Return Me
    End Function

    Public Function OnWindowCommandInvoked(handler As EventHandler(Of TopBarWindowCommandEventArgs)) As TopBarComponent
        If handler IsNot Nothing Then
            AddHandler WindowCommandInvoked, handler
        End If
        Return Me
    End Function

    Public Function OnWindowCommandInvoked(action As Action(Of TopBarComponent, TopBarWindowCommand)) As TopBarComponent
        If action Is Nothing Then Return Me
        AddHandler WindowCommandInvoked,
        Sub(sender As Object, e As TopBarWindowCommandEventArgs)
            If e Is Nothing Then Return
            action(Me, e.Command)
        End Sub
        Return Me
    End Function

    ''' <summary>
    ''' After Dispose the call is silently ignored. Any previous adapter is disposed first, so at
    ''' most one form is attached at a time. The form's text is copied only when the current title
    ''' is blank: a Title of "" with form text "Editor" becomes "Editor", while a Title of "Main" is
    ''' kept.
    ''' </summary>
    Public Sub AttachWindow(form As Form)
        If _disposed Then Return
        If form Is Nothing Then Throw New ArgumentNullException(NameOf(form))
        DetachWindow()
        _windowAdapter = New TopBarNativeWindowAdapter(form)
        _engine.HostActions = Me
        If String.IsNullOrWhiteSpace(Title) Then
            Title = form.Text
        End If
    End Sub

    ''' <summary>
    ''' Safe to call with no window attached. Errors from disposing the adapter are swallowed, and
    ''' the field is cleared either way.
    ''' </summary>
    Public Sub DetachWindow()
        If _windowAdapter IsNot Nothing Then
            Try
                _windowAdapter.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, , "DetachWindow")
            End Try
            _windowAdapter = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Unlike AttachWindow, this always overwrites the current title with the form's text. Errors
    ''' are swallowed.
    ''' </summary>
    Public Sub SyncTitleFromAttachedWindow()
        If _disposed OrElse _windowAdapter Is Nothing Then Return
        Try
            Title = _windowAdapter.Form.Text
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, , "SyncTitleFromAttachedWindow")
        End Try
    End Sub

    ''' <summary>
    ''' A Nothing canvas or context skips drawing and also leaves the cached context and rectangle
    ''' unchanged. Those cached values are what later allow the menu to open.
    ''' </summary>
    Public Sub Render(canvas As SKCanvas, ctx As ThemeContext, barRectPx As SKRect, timeSeconds As Single)
        If _disposed OrElse canvas Is Nothing OrElse ctx Is Nothing Then Return
        _lastCtx = ctx
        _lastBarRectPx = barRectPx
        _engine.Render(canvas, ctx, barRectPx, timeSeconds)
    End Sub

    Public Sub PointerMove(ptPx As SKPoint)
        If _disposed Then Return
        _engine.PointerMove(ptPx)
    End Sub

    Public Sub PointerDown(ptPx As SKPoint, Optional screenPt As SKPoint? = Nothing)
        If _disposed Then Return
        _engine.PointerDown(ptPx, screenPt)
    End Sub

    Public Sub PointerUp(ptPx As SKPoint, Optional screenPt As SKPoint? = Nothing)
        If _disposed Then Return
        _engine.PointerUp(ptPx, screenPt)
    End Sub

    Public Sub PointerLeave()
        If _disposed Then Return
        _engine.PointerLeave()
    End Sub

    Public Sub PointerMoveScreen(screenPt As SKPoint)
        If _disposed Then Return
        _engine.PointerMoveScreen(screenPt)
    End Sub

    ''' <summary>
    ''' Returns False after Dispose, so the host stops routing capture to the bar.
    ''' </summary>
    Public Function WantsCaptureAt(ptPx As SKPoint) As Boolean
        If _disposed Then Return False
        Return _engine.WantsCaptureAt(ptPx)
    End Function

    Public Sub ConfigureMenuLottie(asm As Assembly, resourceName As String)
        If _disposed Then Return
        _engine.ConfigureMenuLottie(asm, resourceName)
    End Sub

    ''' <summary>
    ''' A click while the popup is open closes it, so the button toggles. The open-state visual
    ''' follows the popup's IsOpen after Show, so if Show does not open it, the button does not stay
    ''' marked open. After an exception the visual is reset explicitly.
    ''' </summary>
    Private Sub OnMenuButtonClicked(sender As Object, e As TopBarMenuButtonClickEventArgs)
        If _disposed OrElse e Is Nothing OrElse _floatRuntime Is Nothing OrElse _lastCtx Is Nothing OrElse _menuModel Is Nothing OrElse _menuModel.Root Is Nothing Then Return

        Dim popupService As DropDownMenuPopupService = EnsureMenuPopupService()
        If popupService Is Nothing Then Return
        If popupService.IsOpen Then
            CloseMenuFloat()
            Return
        End If

        Try
            popupService.Show(e.BarRectPx, _menuModel, AddressOf ExecuteMenuCommand, CreateTopBarMenuPresentation())
            _engine.SetMenuButtonOpenVisual(popupService.IsOpen)
            Invalidate()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, , "OnMenuButtonClicked")
            _engine.SetMenuButtonOpenVisual(False)
            Invalidate()
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing once disposed or when no runtime is set. Subscribing to Closed lets closes
    ''' raised by the service itself reset the button visual.
    ''' </summary>
    Private Function EnsureMenuPopupService() As DropDownMenuPopupService
        If _disposed Then Return Nothing
        If _floatRuntime Is Nothing Then Return Nothing

        If _menuPopup Is Nothing Then
            _menuPopup = New DropDownMenuPopupService(
                _floatRuntime,
                AddressOf ResolveMenuContext,
                AddressOf ResolveFloatViewportBoundsPx,
                "DRAVOLIO.TopBar.Menu",
                "DRAVOLIO.DropDownMenu")
            AddHandler _menuPopup.Closed, AddressOf OnMenuPopupClosed
        End If

        Return _menuPopup
    End Function

    ''' <summary>
    ''' The provider wins when it returns a context. If it returns Nothing or throws, the context
    ''' cached by the last Render is used instead, and that may also be Nothing.
    ''' </summary>
    Private Function ResolveMenuContext() As ThemeContext
        If _contextProvider IsNot Nothing Then
            Try
                Dim resolved As ThemeContext = _contextProvider()
                If resolved IsNot Nothing Then Return resolved
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.Swallow(ex, , "ResolveMenuContext")
            End Try
        End If

        Return _lastCtx
    End Function

    ''' <summary>
    ''' Without any context the viewport is an empty rectangle. Otherwise the bounds come from the
    ''' cached bar rectangle and the sanitized dpi.
    ''' </summary>
    Private Function ResolveFloatViewportBoundsPx() As SKRect
        Dim ctx As ThemeContext = ResolveMenuContext()
        If ctx Is Nothing Then Return SKRect.Empty

        Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)

        Return BuildSafeFloatInputBounds(_lastBarRectPx, dpi)
    End Function

    ''' <summary>
    ''' Builds a new presentation on every show: fullscreen placement, fade plus scale on open, fade
    ''' on close over 120 ms, and no dimming.
    ''' </summary>
    Private Shared Function CreateTopBarMenuPresentation() As DRAVOLIOFloatPresentation
        Return New DRAVOLIOFloatPresentation() With {
            .Placement = DRAVOLIOFloatPlacement.Fullscreen,
            .Transition = DRAVOLIOFloatTransitionKind.Fade Or DRAVOLIOFloatTransitionKind.Scale,
            .CloseTransition = DRAVOLIOFloatTransitionKind.Fade,
            .DurationMs = 120,
            .Easing = DRAVOLIOFloatEasing.Standard,
            .DimBackground = False,
            .DimOpacity = 0.0F
        }
    End Function

    ''' <summary>
    ''' Left and top are pulled to 0 when the bar sits at positive coordinates, and the rectangle
    ''' reaches at least 4000 × dpi past the bar's origin. For example, a bar of (10, 0, 810, 40),
    ''' with SafeDpi returning 1.5, gives left min(0,10)=0, top 0, right max(810, 10+6000)=6010 and
    ''' bottom max(40, 0+6000)=6000.
    ''' </summary>
    Private Shared Function BuildSafeFloatInputBounds(barRectPx As SKRect, dpi As Single) As SKRect
        dpi = PixelSnap.SafeDpi(dpi)

        Dim safeLeft As Single = Math.Min(0.0F, barRectPx.Left)
        Dim safeTop As Single = Math.Min(0.0F, barRectPx.Top)
        Dim safeRight As Single = Math.Max(barRectPx.Right, barRectPx.Left + 4000.0F * dpi)
        Dim safeBottom As Single = Math.Max(barRectPx.Bottom, barRectPx.Top + 4000.0F * dpi)

        Return New SKRect(safeLeft, safeTop, safeRight, safeBottom)
    End Function

    ''' <summary>
    ''' Only unsubscribes and drops the reference; it does not close the popup. Both callers, the
    ''' FloatRuntime setter and Dispose, call CloseMenuFloat first.
    ''' </summary>
    Private Sub ReleaseMenuPopupService()
        If _menuPopup Is Nothing Then Return

        Try
            RemoveHandler _menuPopup.Closed, AddressOf OnMenuPopupClosed
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, , "ReleaseMenuPopupService")
        End Try

        _menuPopup = Nothing
    End Sub

    ''' <summary>
    ''' When an open popup is closed, resetting the button is left to the Closed handler. If no
    ''' popup is open, or Close throws, the handler is called directly so the visual is still reset
    ''' and a repaint is requested.
    ''' </summary>
    Private Sub CloseMenuFloat()
        Try
            If _menuPopup IsNot Nothing AndAlso _menuPopup.IsOpen Then
                _menuPopup.Close()
                Return
            End If
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, , "CloseMenuFloat")
        End Try

        OnMenuPopupClosed(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Does nothing after Dispose, so the CloseMenuFloat call inside Dispose resets nothing.
    ''' </summary>
    Private Sub OnMenuPopupClosed(sender As Object, e As EventArgs)
        If _disposed Then Return
        _engine.SetMenuButtonOpenVisual(False)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Engine callback for repaints. It goes through the guarded raise, so a failing host handler
    ''' cannot break the engine's call.
    ''' </summary>
    Public Sub Invalidate() Implements ITopBarInvalidator.Invalidate
        RaiseRequestInvalidateSafe()
    End Sub

    ''' <summary>
    ''' All three drag callbacks share one guard: when disposed, when dragging is disabled, or with
    ''' no attached window, the engine's drag requests are dropped.
    ''' </summary>
    Public Sub BeginDrag(screenPt As SKPoint) Implements ITopBarHostActions.BeginDrag
        If _disposed OrElse Not EnableNativeWindowDrag OrElse _windowAdapter Is Nothing Then Return
        Try
            _windowAdapter.BeginDrag(screenPt)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, , "BeginDrag")
        End Try
    End Sub

    Public Sub DragTo(screenPt As SKPoint) Implements ITopBarHostActions.DragTo
        If _disposed OrElse Not EnableNativeWindowDrag OrElse _windowAdapter Is Nothing Then Return
        Try
            _windowAdapter.DragTo(screenPt)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, , "DragTo")
        End Try
    End Sub

    Public Sub EndDrag() Implements ITopBarHostActions.EndDrag
        If _disposed OrElse Not EnableNativeWindowDrag OrElse _windowAdapter Is Nothing Then Return
        Try
            _windowAdapter.EndDrag()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, , "EndDrag")
        End Try
    End Sub

    ''' <summary>
    ''' The id is trimmed, so "  window.close " is handled as "window.close". Blank ids are ignored.
    ''' The button visual is reset before dispatch, and ids taken as standard window commands are
    ''' not forwarded to MenuCommandInvoked.
    ''' </summary>
    Private Sub ExecuteMenuCommand(commandId As String)
        Dim id As String = If(commandId, String.Empty).Trim()
        If id.Length = 0 Then Return
        _engine.SetMenuButtonOpenVisual(False)
        If TryExecuteStandardWindowCommand(id) Then Return
        RaiseMenuCommandInvokedSafe(id)
    End Sub

    ''' <summary>
    ''' A handler that throws stops the remaining handlers in the invocation list. The exception is
    ''' swallowed and tagged with the event name.
    ''' </summary>
    Private Sub RaiseRequestInvalidateSafe()
        Try
            RaiseEvent RequestInvalidate(Me, EventArgs.Empty)
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, "TopBarComponent.RequestInvalidate", "RaiseRequestInvalidateSafe")
        End Try
    End Sub

    Private Sub RaiseMenuCommandInvokedSafe(commandKey As String)
        Try
            RaiseEvent MenuCommandInvoked(Me, New TopBarCommandEventArgs(commandKey))
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, "TopBarComponent.MenuCommandInvoked", "RaiseMenuCommandInvokedSafe")
        End Try
    End Sub

    Private Sub RaiseWindowCommandInvokedSafe(command As TopBarWindowCommand)
        Try
            RaiseEvent WindowCommandInvoked(Me, New TopBarWindowCommandEventArgs(command))
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex, "TopBarComponent.WindowCommandInvoked", "RaiseWindowCommandInvokedSafe")
        End Try
    End Sub

    ''' <summary>
    ''' Ids are matched case-insensitively. The event is raised before the window action, so
    ''' handlers see a close before the form closes. A match returns True even with no window
    ''' attached, which keeps the id out of MenuCommandInvoked. When the feature is disabled, every
    ''' id goes to MenuCommandInvoked instead.
    ''' </summary>
    Private Function TryExecuteStandardWindowCommand(commandId As String) As Boolean
        If Not EnableStandardWindowCommands Then Return False

        If String.Equals(commandId, "window.minimize", StringComparison.OrdinalIgnoreCase) Then
            RaiseWindowCommandInvokedSafe(TopBarWindowCommand.Minimize)
            If _windowAdapter IsNot Nothing Then _windowAdapter.Minimize()
            Return True
        End If

        If String.Equals(commandId, "window.toggle_max_restore", StringComparison.OrdinalIgnoreCase) Then
            RaiseWindowCommandInvokedSafe(TopBarWindowCommand.ToggleMaximizeRestore)
            If _windowAdapter IsNot Nothing Then _windowAdapter.ToggleMaximizeRestore()
            Return True
        End If

        If String.Equals(commandId, "window.close", StringComparison.OrdinalIgnoreCase) Then
            RaiseWindowCommandInvokedSafe(TopBarWindowCommand.CloseWindow)
            If _windowAdapter IsNot Nothing Then _windowAdapter.CloseWindow()
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Repeat calls do nothing. Setting _disposed first makes public methods and callbacks return
    ''' early while teardown runs. Each step sits in its own Try, so one failure does not skip the
    ''' rest. The engine is disposed before the painter it draws with.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True

        Try
            RemoveHandler _engine.MenuButtonClicked, AddressOf OnMenuButtonClicked
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex)
        End Try

        Try
            CloseMenuFloat()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex)
        End Try

        Try
            ReleaseMenuPopupService()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex)
        End Try

        Try
            DetachWindow()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex)
        End Try

        Try
            _engine.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex)
        End Try

        Try
            _primitives.Dispose()
        Catch ex As Exception
            DRAVOLIOExceptionSilencer.Swallow(ex)
        End Try

        ' References are cleared after teardown, so a later Render would be needed to cache a
        ' context again, and after Dispose Render returns early.
        _floatRuntime = Nothing
        _menuModel = Nothing
        _menuPopup = Nothing
        _contextProvider = Nothing
        _lastCtx = Nothing
        _lastBarRectPx = SKRect.Empty
    End Sub

End Class
End Namespace
