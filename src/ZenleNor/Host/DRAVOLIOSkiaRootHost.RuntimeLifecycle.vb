' Builds and owns the Skia-backed root host for a WinForms form. The constructor creates the GL
' surface control, the core services and a chain of coordinators, and wires them to each other
' through delegates that call back into this class. The render coordinator calls the private
' Raise* callbacks, which sync input, draw the attached top bar and raise the render events.
' Size-profile, theme and control changes all funnel into one retained layout-refresh routine that
' invalidates layout slots, rebuilds composition, notifies listeners and repaints. Message boxes,
' file explorers, toasts and drop-down menus are forwarded to the float services coordinator.
' Dispose sets the _disposed flag first, which most entry points check, and then tears the parts
' down one at a time.
Imports System.Globalization
Imports System.Windows.Forms
Imports ZenleNor.Composition
Imports ZenleNor.Components
Imports ZenleNor.Components.DropDownMenu
Imports ZenleNor.Controls
Imports ZenleNor.Diagnostics
Imports ZenleNor.FloatRuntime
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Host
    Partial Friend NotInheritable Class DRAVOLIOSkiaRootHost
        Implements IDisposable

        ''' <summary>
        ''' Raised through the private Raise* callbacks handed to the render coordinator, passing
        ''' the frame's canvas, image info and context straight through. RenderBeforeOverlay fires
        ''' only after the attached top bar has been drawn.
        ''' </summary>
        Friend Event RenderAfterControls(canvas As SKCanvas, info As SKImageInfo, ctx As JalriRexContext)
        Friend Event RenderAfterOverlay(canvas As SKCanvas, info As SKImageInfo, ctx As JalriRexContext)
        Friend Event RenderBeforeControls(canvas As SKCanvas, info As SKImageInfo, ctx As JalriRexContext)
        Friend Event RenderBeforeOverlay(canvas As SKCanvas, info As SKImageInfo, ctx As JalriRexContext)
        ''' <summary>
        ''' ResizeBegin comes from the core service builder's resize callback and
        ''' SizeLayoutRefreshRequested from RequestRetainedSizeLayoutRefresh. SurfaceMeasured and
        ''' SyncInputBeforeRender come from render coordinator callbacks, and both are suppressed
        ''' once the host is disposed.
        ''' </summary>
        Friend Event ResizeBegin()
        Friend Event SizeLayoutRefreshRequested(reason As String)
        Friend Event SurfaceMeasured(sizePx As SKSizeI)
        Friend Event SyncInputBeforeRender()

        Private ReadOnly _form As Form
        ''' <summary>
        ''' Owns the SKGLControl placed on the form with the given dock style. Dispose releases it
        ''' last, after everything that uses the control.
        ''' </summary>
        Private ReadOnly _surfaceCoordinator As DRAVOLIOSkiaHostSurfaceCoordinator

        ''' <summary>
        ''' The GL control taken from the surface coordinator. RequestInvalidate, InvalidateNow,
        ''' PresentFrameNow and PostToUiThreadCore act on it directly.
        ''' </summary>
        Private ReadOnly _sk As SkiaSharp.Views.Desktop.SKGLControl

        Private ReadOnly _services As DRAVOLIOSkiaHostServices
        Private ReadOnly _rootInput As DRAVOLIOSkiaRootInputCoordinator
        ''' <summary>
        ''' Optional. RebuildCore runs it before rebuilding the current composition.
        ''' </summary>
        Private ReadOnly _rebuildCallback As Action
        Private ReadOnly _themeCoordinator As DRAVOLIOSkiaHostThemeCoordinator
        Private ReadOnly _viewportCoordinator As DRAVOLIOSkiaHostViewportCoordinator
        Private ReadOnly _compositionCoordinator As DRAVOLIOSkiaHostCompositionCoordinator
        Private ReadOnly _floatRuntimeCoordinator As DRAVOLIOSkiaHostFloatRuntimeCoordinator
        Private ReadOnly _topBarCoordinator As DRAVOLIOSkiaHostTopBarCoordinator
        Private ReadOnly _floatServicesCoordinator As DRAVOLIOSkiaHostFloatServicesCoordinator
        Private ReadOnly _renderCoordinator As DRAVOLIOSkiaHostRenderCoordinator
        Private ReadOnly _lifecycleCoordinator As DRAVOLIOSkiaHostLifecycleCoordinator
        Private ReadOnly _tooltips As DRAVOLIOTooltips

        ''' <summary>
        ''' Set once, at the start of Dispose, and never cleared. Most entry points return early
        ''' when it is True, and queued UI-thread actions check it again just before running.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Construction order matters: each coordinator is created after the ones it references,
        ''' and delegates that capture later fields guard against Nothing. Throws
        ''' ArgumentNullException when owner is Nothing; every other parameter has a default.
        ''' </summary>
        Friend Sub New(owner As Form, Optional dockStyle As DockStyle = DockStyle.Fill, Optional autoHookPointerInput As Boolean = True, Optional rebuildCallback As Action = Nothing)
            If owner Is Nothing Then Throw New ArgumentNullException("owner")
            ZenleNorRuntimeBootstrap.EnsureInitialized()

            _form = owner
            _rebuildCallback = rebuildCallback

            _surfaceCoordinator = New DRAVOLIOSkiaHostSurfaceCoordinator(_form, dockStyle)
            _sk = _surfaceCoordinator.SkControl
            ' The builder gets delegates into this instance before _services is assigned. If it
            ' calls RequestInvalidate during Build, that method falls back to invalidating _sk,
            ' which is already set on the line above.
            _services = DRAVOLIOSkiaHostCoreServiceBuilder.Build(_form, _sk, AddressOf RebuildCore, AddressOf RequestInvalidate, AddressOf OnResizeBeginCore, autoHookPointerInput)

            ' The composition, float runtime and top bar coordinators all share this input
            ' coordinator.
            _rootInput = _services.Input

            ' The same theme host goes to the theme and render coordinators and serves as the key
            ' for the overflow presenter registration.
            Dim sharedThemeHost As ThemeHost = _services.ThemeHost
            Dim hostRuntime As DRAVOLIOSkiaHostRuntime = _services.Runtime

            ' _renderCoordinator is only assigned further down, so this size provider returns
            ' SKSizeI.Empty if it is called before then.
            _themeCoordinator = New DRAVOLIOSkiaHostThemeCoordinator(
                sharedThemeHost,
                _sk,
                Function() If(_renderCoordinator Is Nothing, SKSizeI.Empty, _renderCoordinator.SurfaceSizePx),
                AddressOf RequestInvalidate,
                AddressOf RequestSizeLayoutRefreshFromTheme)

            ' The DPI lambda reads _themeCoordinator, which is already assigned at this point. The
            ' size lambda uses the same Nothing guard as the one above.
            _viewportCoordinator = New DRAVOLIOSkiaHostViewportCoordinator(
                _sk,
                Function() If(_renderCoordinator Is Nothing, SKSizeI.Empty, _renderCoordinator.SurfaceSizePx),
                Function() _themeCoordinator.GetDpi())

            ' Receives Me before the remaining coordinators exist. Members reached through it that
            ' read later fields, such as SurfaceSizePx, return their empty fallbacks until those
            ' fields are set.
            _compositionCoordinator = New DRAVOLIOSkiaHostCompositionCoordinator(
                Me,
                _rootInput,
                _viewportCoordinator)

            _floatRuntimeCoordinator = New DRAVOLIOSkiaHostFloatRuntimeCoordinator(_rootInput, AddressOf RequestInvalidate)

            ' These lambdas are evaluated when the controls layer calls them, not now, so they see
            ' the coordinators as they are at call time. Size layout refreshes requested by
            ' controls rebuild composition and also repaint.
            _services.ControlsLayer.SetRuntimeServices(New ZenleNor.Controls.DRAVOLIOControlRuntimeServices(
                Function() FloatRuntimeCore,
                Function() SurfaceSizePx,
                AddressOf RequestSizeLayoutRefreshFromControl,
                AddressOf PostToUiThreadCore))

            _floatServicesCoordinator = New DRAVOLIOSkiaHostFloatServicesCoordinator(Me)

            ' Registers this host's overflow presenter under the shared theme host. Dispose
            ' unregisters it using the same theme host.
            DRAVOLIOCommandActionsOverflowPresenterRegistry.Register(sharedThemeHost, AddressOf PresentCommandActionsOverflow)

            _topBarCoordinator = New DRAVOLIOSkiaHostTopBarCoordinator(
                _form,
                _rootInput,
                Function() _themeCoordinator.TryGetContext(),
                Function() FloatRuntimeCore,
                AddressOf RequestInvalidate)

            _tooltips = New DRAVOLIOTooltips(Me)

            ' Receives the callbacks for input sync, surface measurement, the four render events
            ' and the application surface material scope. Its viewport lambda calls
            ' GetSurfaceViewportPx with no top inset.
            _renderCoordinator = New DRAVOLIOSkiaHostRenderCoordinator(
                _sk,
                sharedThemeHost,
                _services,
                _compositionCoordinator,
                _floatRuntimeCoordinator,
                Function() GetSurfaceViewportPx(),
                AddressOf RaiseSyncInputBeforeRender,
                AddressOf OnSurfaceMeasuredCore,
                AddressOf RaiseRenderBeforeControls,
                AddressOf RaiseRenderAfterControls,
                AddressOf RaiseRenderBeforeOverlay,
                AddressOf RaiseRenderAfterOverlay,
                AddressOf BeginApplicationSurfaceMaterialRuntimeScope)

            ' Created last among the coordinators because it takes the render coordinator. Setup
            ' and Dispose both forward to it.
            _lifecycleCoordinator = New DRAVOLIOSkiaHostLifecycleCoordinator(
                _sk,
                hostRuntime,
                _renderCoordinator,
                AddressOf RequestInvalidate)

            ' Subscribes to a type-level event, whose delegate keeps this instance reachable.
            ' Dispose removes this handler before anything else is torn down.
            AddHandler DRAVOLIORuntimeSizeProfileService.CurrentChangedInternal, AddressOf RuntimeSizeProfile_CurrentChanged
        End Sub

        ''' <summary>
        ''' The non-obsolete accessor, used by the constructor's lambdas and by other code in the
        ''' assembly. The obsolete FloatRuntime property below forwards here.
        ''' </summary>
        Friend ReadOnly Property FloatRuntimeCore As ZenleNor.FloatRuntime.DRAVOLIOFloatRuntime
            Get
                Return _floatRuntimeCoordinator.Runtime
            End Get
        End Property

        ''' <summary>
        ''' Marked Obsolete with error set to True, so any reference to this property fails to
        ''' compile; code in the assembly uses the matching *Core property instead. SkControl,
        ''' Services, ThemeHost, ControlsLayer, ControlsWinForms, Runtime and Input follow the same
        ''' pattern.
        ''' </summary>
        <Obsolete("FloatRuntime is raw RootHost runtime access. Prefer DRAVOLIOApplicationWindow.Services/Shell/Rendering facades for SDK code.", True)>
        Friend ReadOnly Property FloatRuntime As ZenleNor.FloatRuntime.DRAVOLIOFloatRuntime
            Get
                Return FloatRuntimeCore
            End Get
        End Property

        Friend ReadOnly Property TooltipsCore As DRAVOLIOTooltips
            Get
                Return _tooltips
            End Get
        End Property

        Friend ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Friend ReadOnly Property OwnerForm As Form
            Get
                Return _form
            End Get
        End Property

        <Obsolete("SkControl is raw native-host access. Prefer DRAVOLIOApplicationWindow.Geometry/Input/Rendering facades for SDK code.", True)>
        Friend ReadOnly Property SkControl As SkiaSharp.Views.Desktop.SKGLControl
            Get
                Return _sk
            End Get
        End Property

        Friend ReadOnly Property ServicesCore As DRAVOLIOSkiaHostServices
            Get
                Return _services
            End Get
        End Property

        <Obsolete("Services is raw host-services access. Prefer DRAVOLIOApplicationWindow typed facades for SDK code.", True)>
        Friend ReadOnly Property Services As DRAVOLIOSkiaHostServices
            Get
                Return _services
            End Get
        End Property

        ''' <summary>
        ''' The theme host from the core services. It is the same instance that keys the overflow
        ''' presenter registration in the constructor and in Dispose.
        ''' </summary>
        Friend ReadOnly Property ThemeHostCore As ThemeHost
            Get
                Return _services.ThemeHost
            End Get
        End Property

        <Obsolete("Advanced raw ThemeHost access. Prefer DRAVOLIOApplicationWindow.Theme for SDK code and use AdvancedRootHost.ThemeHost only for deep framework extensions.", True)>
        Friend ReadOnly Property ThemeHost As ThemeHost
            Get
                Return ThemeHostCore
            End Get
        End Property

        Friend ReadOnly Property ControlsLayerCore As ZenleNor.Controls.ControlsLayer
            Get
                Return _services.ControlsLayer
            End Get
        End Property

        <Obsolete("ControlsLayer is raw RootHost controls access. Prefer DRAVOLIOApplicationWindow.Controls for SDK code.", True)>
        Friend ReadOnly Property ControlsLayer As ZenleNor.Controls.ControlsLayer
            Get
                Return _services.ControlsLayer
            End Get
        End Property

        Friend ReadOnly Property ControlsWinFormsCore As DRAVOLIOSkiaWinFormsControlsLayer
            Get
                Return _services.ControlsWinForms
            End Get
        End Property

        <Obsolete("ControlsWinForms is raw host integration access. Prefer DRAVOLIOApplicationWindow.Controls for SDK code.", True)>
        Friend ReadOnly Property ControlsWinForms As DRAVOLIOSkiaWinFormsControlsLayer
            Get
                Return _services.ControlsWinForms
            End Get
        End Property

        ''' <summary>
        ''' Composition, Layout, Page and Screen are read from the composition coordinator on every
        ''' access.
        ''' </summary>
        Friend ReadOnly Property Composition As DRAVOLIOCompositionHostRuntime
            Get
                Return _compositionCoordinator.Runtime
            End Get
        End Property

        Friend ReadOnly Property Layout As DRAVOLIOHostLayoutFacade
            Get
                Return _compositionCoordinator.Layout
            End Get
        End Property

        Friend ReadOnly Property Page As DRAVOLIOHostPageFacade
            Get
                Return _compositionCoordinator.Page
            End Get
        End Property

        Friend ReadOnly Property Screen As DRAVOLIOHostScreenFacade
            Get
                Return _compositionCoordinator.Screen
            End Get
        End Property

        Friend ReadOnly Property RuntimeCore As DRAVOLIOSkiaHostRuntime
            Get
                Return _services.Runtime
            End Get
        End Property

        <Obsolete("Runtime is raw host runtime access. Prefer DRAVOLIOApplicationWindow.Rendering/Geometry and Refresh for SDK code.", True)>
        Friend ReadOnly Property Runtime As DRAVOLIOSkiaHostRuntime
            Get
                Return _services.Runtime
            End Get
        End Property

        Friend ReadOnly Property InputCore As DRAVOLIOSkiaRootInputCoordinator
            Get
                Return _rootInput
            End Get
        End Property

        <Obsolete("Input is raw RootHost input coordinator access. Prefer DRAVOLIOApplicationWindow.Input for SDK code.", True)>
        Friend ReadOnly Property Input As DRAVOLIOSkiaRootInputCoordinator
            Get
                Return _rootInput
            End Get
        End Property

        ''' <summary>
        ''' Returns SKSizeI.Empty until the render coordinator exists. This matters because the
        ''' controls layer's runtime services read this property through a lambda that is set up
        ''' before the render coordinator.
        ''' </summary>
        Friend ReadOnly Property SurfaceSizePx As SKSizeI
            Get
                Return If(_renderCoordinator Is Nothing, SKSizeI.Empty, _renderCoordinator.SurfaceSizePx)
            End Get
        End Property

        ''' <summary>
        ''' Nothing when there is no top bar coordinator or when no bar is attached.
        ''' </summary>
        Friend ReadOnly Property AttachedTopBar As DRAVOLIOTopBarComponent
            Get
                Return If(_topBarCoordinator Is Nothing, Nothing, _topBarCoordinator.Current)
            End Get
        End Property

        ''' <summary>
        ''' Forwards the router callbacks unchanged to the input coordinator and ignores the call
        ''' after Dispose. The same owner object is what ClearApplicationScrollPointerRouter passes
        ''' on.
        ''' </summary>
        Friend Sub AttachApplicationScrollPointerRouter(owner As Object,
                                                         pointerDown As Func(Of Integer, Integer, MouseButtons, Boolean),
                                                         pointerMove As Func(Of Integer, Integer, Boolean),
                                                         pointerUp As Func(Of Integer, Integer, MouseButtons, Boolean),
                                                         pointerWheel As Func(Of Integer, Integer, Integer, Boolean),
                                                         pointerLeave As Func(Of Boolean),
                                                         pointerCancel As Func(Of Boolean),
                                                         wantsPointer As Func(Of Integer, Integer, Boolean),
                                                         hasCapture As Func(Of Boolean))
            If IsDisposed Then Return
            _rootInput.AttachApplicationScrollPointerRouter(
                owner,
                pointerDown,
                pointerMove,
                pointerUp,
                pointerWheel,
                pointerLeave,
                pointerCancel,
                wantsPointer,
                hasCapture)
        End Sub

        Friend Sub ClearApplicationScrollPointerRouter(owner As Object)
            If IsDisposed Then Return
            _rootInput.ClearApplicationScrollPointerRouter(owner)
        End Sub

        ''' <summary>
        ''' Registered with the overflow presenter registry in the constructor. Does nothing after
        ''' Dispose, for a missing anchor or an empty list, when the anchor resolves to an empty
        ''' logical rect, or when no popup service can be created.
        ''' </summary>
        Private Sub PresentCommandActionsOverflow(anchorControl As DRAVOLIOControlBase, overflowActions As IReadOnlyList(Of DRAVOLIOControlBase))
            If _disposed OrElse anchorControl Is Nothing OrElse overflowActions Is Nothing OrElse overflowActions.Count = 0 Then Return
            Dim anchorLogical = DRAVOLIOLayoutSlotBoundsResolver.ResolveFloatAnchorLogical(anchorControl)
            If anchorLogical.IsEmpty Then Return
            Dim popup = CreateDropDownMenuPopupServiceCore()
            If popup Is Nothing Then Return
            ' The anchor is converted from logical units to pixels, and the menu items are filled
            ' in later by the builder callback. The two Nothing arguments leave the popup's
            ' remaining options unset.
            popup.Show(LogicalToPx(anchorLogical), Sub(menu) BuildCommandActionsOverflowMenu(menu, overflowActions), Nothing, Nothing)
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Adds one action item per non-Nothing entry, in list order. Each item's label, key and
        ''' enabled state are fixed when the menu is built.
        ''' </summary>
        Private Shared Sub BuildCommandActionsOverflowMenu(menu As DRAVOLIODropDownMenuBuilder, overflowActions As IReadOnlyList(Of DRAVOLIOControlBase))
            If menu Is Nothing OrElse overflowActions Is Nothing Then Return
            For index = 0 To overflowActions.Count - 1
                Dim action = overflowActions(index)
                If action Is Nothing Then Continue For
                ' The key comes from the list position using the invariant culture, so index 2
                ' gives "dravolio_command_overflow_2". Nothing entries are skipped but keep their
                ' index, so keys can have gaps.
                Dim itemKey = "dravolio_command_overflow_" & index.ToString(CultureInfo.InvariantCulture)
                Dim itemText = ResolveCommandActionsOverflowText(action, index)
                ' Enabled is captured only once, here. If a control is disabled later, its item
                ' stays enabled, which is why InvokeCommandAction checks Enabled again.
                Dim enabled = action.Enabled AndAlso CanInvokeCommandAction(action)
                menu.AddAction(itemText, itemKey, Sub() InvokeCommandAction(action), enabled, "", DRAVOLIODropDownMenuItemIntent.Default)
            Next
        End Sub

        ''' <summary>
        ''' Tries trimmed button text first, then the trimmed control Name, then a one-based
        ''' fallback. For example, a control at index 2 with blank text and a blank name gets
        ''' "Action 3".
        ''' </summary>
        Private Shared Function ResolveCommandActionsOverflowText(action As DRAVOLIOControlBase, index As Integer) As String
            If action Is Nothing Then Return "Action " & (index + 1).ToString(CultureInfo.InvariantCulture)
            Dim button = TryCast(action, DRAVOLIOButton)
            If button IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(button.Text) Then
                Return button.Text.Trim()
            End If
            If Not String.IsNullOrWhiteSpace(action.Name) Then
                Return action.Name.Trim()
            End If
            Return "Action " & (index + 1).ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Decides only the menu item's enabled state. InvokeCommandAction repeats the same button
        ''' check and reflection lookup when the item is chosen.
        ''' </summary>
        Private Shared Function CanInvokeCommandAction(action As DRAVOLIOControlBase) As Boolean
            If action Is Nothing Then Return False
            If TypeOf action Is DRAVOLIOButton Then Return True
            ' DRAVOLIOButton short-circuits. Any other control counts as invocable only if it
            ' exposes a public, parameterless instance PerformClick.
            Return action.GetType().GetMethod("PerformClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public, Nothing, Type.EmptyTypes, Nothing) IsNot Nothing
        End Function

        ''' <summary>
        ''' Runs when the menu item is chosen. Returns silently for a Nothing control, a control
        ''' that has since been disabled, or a control with no matching PerformClick.
        ''' </summary>
        Private Shared Sub InvokeCommandAction(action As DRAVOLIOControlBase)
            If action Is Nothing OrElse Not action.Enabled Then Return
            Dim button = TryCast(action, DRAVOLIOButton)
            If button IsNot Nothing Then
                button.PerformClick()
                Return
            End If
            Dim method = action.GetType().GetMethod("PerformClick", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public, Nothing, Type.EmptyTypes, Nothing)
            ' Invoking through reflection wraps any exception thrown by PerformClick in a
            ' TargetInvocationException.
            If method IsNot Nothing Then method.Invoke(action, New Object() {})
        End Sub

        ''' <summary>
        ''' The message box and file explorer methods come in three forms, each forwarding its
        ''' arguments unchanged to the float services coordinator: Create* returns a request, Show*
        ''' returns a handle, and *Ex returns a DRAVOLIOFloatShowResult. Message boxes default to
        ''' QueueAfterCurrentClosed.
        ''' </summary>
        Friend Function CreateMessageBoxFloatRequest(ownerKey As String,
                                                     messageBox As MessageBoxRequest,
                                                     Optional initialBoundsPx As SKRect = Nothing,
                                                     Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                                                     Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                                     Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                                     Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
            Return _floatServicesCoordinator.CreateMessageBoxRequest(ownerKey, messageBox, initialBoundsPx, showPolicy, shield, onOpened, onClosed)
        End Function

        Friend Function ShowMessageBoxFloat(ownerKey As String,
                                            messageBox As MessageBoxRequest,
                                            Optional initialBoundsPx As SKRect = Nothing,
                                            Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                                            Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
            Return _floatServicesCoordinator.ShowMessageBox(ownerKey, messageBox, initialBoundsPx, showPolicy, shield, onOpened, onClosed)
        End Function

        Friend Function ShowMessageBoxFloatEx(ownerKey As String,
                                            messageBox As MessageBoxRequest,
                                            Optional initialBoundsPx As SKRect = Nothing,
                                            Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.QueueAfterCurrentClosed,
                                            Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                            Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                            Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult
            Return _floatServicesCoordinator.ShowMessageBoxEx(ownerKey, messageBox, initialBoundsPx, showPolicy, shield, onOpened, onClosed)
        End Function

        ''' <summary>
        ''' The Information, Success, Warning and Error helpers take the message before the title
        ''' and default the title to the kind's name, such as "Warning".
        ''' </summary>
        Friend Function ShowInformationMessageBox(ownerKey As String, message As String, Optional title As String = "Information", Optional detail As String = "", Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
            Return _floatServicesCoordinator.ShowInformation(ownerKey, message, title, detail, onClosed)
        End Function

        Friend Function ShowInformationMessageBoxEx(ownerKey As String, message As String, Optional title As String = "Information", Optional detail As String = "", Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult
            Return _floatServicesCoordinator.ShowInformationEx(ownerKey, message, title, detail, onClosed)
        End Function

        Friend Function ShowSuccessMessageBox(ownerKey As String, message As String, Optional title As String = "Success", Optional detail As String = "", Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
            Return _floatServicesCoordinator.ShowSuccess(ownerKey, message, title, detail, onClosed)
        End Function

        Friend Function ShowSuccessMessageBoxEx(ownerKey As String, message As String, Optional title As String = "Success", Optional detail As String = "", Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult
            Return _floatServicesCoordinator.ShowSuccessEx(ownerKey, message, title, detail, onClosed)
        End Function

        Friend Function ShowWarningMessageBox(ownerKey As String, message As String, Optional title As String = "Warning", Optional detail As String = "", Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
            Return _floatServicesCoordinator.ShowWarning(ownerKey, message, title, detail, onClosed)
        End Function

        Friend Function ShowWarningMessageBoxEx(ownerKey As String, message As String, Optional title As String = "Warning", Optional detail As String = "", Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult
            Return _floatServicesCoordinator.ShowWarningEx(ownerKey, message, title, detail, onClosed)
        End Function

        Friend Function ShowErrorMessageBox(ownerKey As String, message As String, Optional title As String = "Error", Optional detail As String = "", Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
            Return _floatServicesCoordinator.ShowError(ownerKey, message, title, detail, onClosed)
        End Function

        Friend Function ShowErrorMessageBoxEx(ownerKey As String, message As String, Optional title As String = "Error", Optional detail As String = "", Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult
            Return _floatServicesCoordinator.ShowErrorEx(ownerKey, message, title, detail, onClosed)
        End Function

        ''' <summary>
        ''' Question and Confirm take the title first and then the message, the reverse of the
        ''' helpers above, and they have no default title.
        ''' </summary>
        Friend Function ShowQuestionMessageBox(ownerKey As String, title As String, message As String, Optional detail As String = "", Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
            Return _floatServicesCoordinator.ShowQuestion(ownerKey, title, message, detail, onClosed)
        End Function

        Friend Function ShowQuestionMessageBoxEx(ownerKey As String, title As String, message As String, Optional detail As String = "", Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult
            Return _floatServicesCoordinator.ShowQuestionEx(ownerKey, title, message, detail, onClosed)
        End Function

        Friend Function ShowConfirmMessageBox(ownerKey As String, title As String, message As String, Optional detail As String = "", Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
            Return _floatServicesCoordinator.ShowConfirm(ownerKey, title, message, detail, onClosed)
        End Function

        Friend Function ShowConfirmMessageBoxEx(ownerKey As String, title As String, message As String, Optional detail As String = "", Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult
            Return _floatServicesCoordinator.ShowConfirmEx(ownerKey, title, message, detail, onClosed)
        End Function

        ''' <summary>
        ''' File explorers default to CloseSameOwnerThenShow rather than the queueing policy the
        ''' message boxes use.
        ''' </summary>
        Friend Function CreateFileExplorerFloatRequest(ownerKey As String,
                                                       Optional options As DRAVOLIOFileExplorerFloatOptions = Nothing,
                                                       Optional initialBoundsPx As SKRect = Nothing,
                                                       Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                                       Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                                       Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                                       Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatRequest
            Return _floatServicesCoordinator.CreateFileExplorerRequest(ownerKey, options, initialBoundsPx, showPolicy, shield, onOpened, onClosed)
        End Function

        Friend Function ShowFileExplorerFloat(ownerKey As String,
                                              Optional options As DRAVOLIOFileExplorerFloatOptions = Nothing,
                                              Optional initialBoundsPx As SKRect = Nothing,
                                              Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                              Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                              Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                              Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatHandle
            Return _floatServicesCoordinator.ShowFileExplorer(ownerKey, options, initialBoundsPx, showPolicy, shield, onOpened, onClosed)
        End Function

        Friend Function ShowFileExplorerFloatEx(ownerKey As String,
                                              Optional options As DRAVOLIOFileExplorerFloatOptions = Nothing,
                                              Optional initialBoundsPx As SKRect = Nothing,
                                              Optional showPolicy As DRAVOLIOFloatShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                                              Optional shield As DRAVOLIOFloatShieldOptions = Nothing,
                                              Optional onOpened As Action(Of DRAVOLIOFloatHandle) = Nothing,
                                              Optional onClosed As Action(Of DRAVOLIOFloatClosedEventArgs) = Nothing) As DRAVOLIOFloatShowResult
            Return _floatServicesCoordinator.ShowFileExplorerEx(ownerKey, options, initialBoundsPx, showPolicy, shield, onOpened, onClosed)
        End Function

        Friend Function CreateToastFloatServiceCore() As DRAVOLIOToastFloatService
            Return _floatServicesCoordinator.CreateToastService()
        End Function

        ''' <summary>
        ''' Ignored after Dispose. The attached bar is drawn in RaiseRenderBeforeOverlay and read
        ''' back through AttachedTopBar.
        ''' </summary>
        Friend Sub AttachTopBar(topBar As DRAVOLIOTopBarComponent, getTopBarLogicalRect As Func(Of SKRect), Optional attachWindow As Boolean = True)
            If _disposed OrElse _topBarCoordinator Is Nothing Then Return
            _topBarCoordinator.Attach(topBar, getTopBarLogicalRect, attachWindow)
        End Sub

        Friend Sub DetachTopBar()
            If _topBarCoordinator Is Nothing Then Return
            _topBarCoordinator.Detach()
        End Sub

        Friend Sub EnsureThemeContextForComposition()
            If _disposed Then Return
            _themeCoordinator.EnsureForComposition()
        End Sub

        ''' <summary>
        ''' The render coordinator's viewport lambda calls this with the default inset of 0.
        ''' </summary>
        Friend Function GetSurfaceViewportPx(Optional topInsetLogical As Single = 0F) As SKRect
            Return _viewportCoordinator.GetSurfaceViewportPx(topInsetLogical)
        End Function

        Friend Function GetDpi() As Single
            Return _themeCoordinator.GetDpi()
        End Function

        ''' <summary>
        ''' Logical-to-pixel conversion is done by the viewport coordinator, which was given the
        ''' theme coordinator's DPI. PresentCommandActionsOverflow and top bar rendering both
        ''' convert through here.
        ''' </summary>
        Friend Function LogicalToPx(boundsLogical As SKRect) As SKRect
            Return _viewportCoordinator.LogicalToPx(boundsLogical)
        End Function

        Friend Function PxToLogical(boundsPx As SKRect) As SKRect
            Return _viewportCoordinator.PxToLogical(boundsPx)
        End Function

        Friend Function ScreenToClientPx(screenPoint As Drawing.Point) As Drawing.Point
            Return _surfaceCoordinator.ScreenToClientPx(screenPoint)
        End Function

        ''' <summary>
        ''' A Nothing viewportProvider is passed on as it is. PresentCommandActionsOverflow calls
        ''' this method with no provider.
        ''' </summary>
        Friend Function CreateDropDownMenuPopupServiceCore(Optional viewportProvider As Func(Of SKRect) = Nothing) As DropDownMenuPopupService
            Return _floatServicesCoordinator.CreateDropDownMenuPopupService(viewportProvider)
        End Function

        ''' <summary>
        ''' Ignored after Dispose. The lifecycle coordinator holds the GL control, host runtime and
        ''' render coordinator passed in at construction.
        ''' </summary>
        Friend Sub Setup()
            If _disposed Then Return
            _lifecycleCoordinator.Setup()
        End Sub

        ''' <summary>
        ''' Syncs the input coordinator's mouse state from the cursor before raising the event, so
        ''' handlers run after the sync. After Dispose, neither step happens.
        ''' </summary>
        Private Sub RaiseSyncInputBeforeRender()
            If _disposed Then Return
            If _rootInput IsNot Nothing Then
                _rootInput.SyncMouseFromCursor()
            End If

            RaiseEvent SyncInputBeforeRender()
        End Sub

        ''' <summary>
        ''' Re-raises the measured surface size as SurfaceMeasured, unless the host is disposed.
        ''' </summary>
        Private Sub OnSurfaceMeasuredCore(sizePx As SKSizeI)
            If _disposed Then Return
            RaiseEvent SurfaceMeasured(sizePx)
        End Sub

        Private Sub RaiseRenderBeforeControls(canvas As SKCanvas, info As SKImageInfo, ctx As JalriRexContext)
            RaiseEvent RenderBeforeControls(canvas, info, ctx)
        End Sub

        Private Sub RaiseRenderAfterControls(canvas As SKCanvas, info As SKImageInfo, ctx As JalriRexContext)
            RaiseEvent RenderAfterControls(canvas, info, ctx)
        End Sub

        ''' <summary>
        ''' Draws the attached top bar, converting its logical rect with LogicalToPx, before raising
        ''' RenderBeforeOverlay, so handlers of that event paint over the bar. After Dispose the bar
        ''' is skipped, but the event is still raised.
        ''' </summary>
        Private Sub RaiseRenderBeforeOverlay(canvas As SKCanvas, info As SKImageInfo, ctx As JalriRexContext)
            If Not _disposed AndAlso _topBarCoordinator IsNot Nothing Then
                _topBarCoordinator.RenderAttachedTopBar(canvas, ctx, AddressOf LogicalToPx)
            End If

            RaiseEvent RenderBeforeOverlay(canvas, info, ctx)
        End Sub

        Private Sub RaiseRenderAfterOverlay(canvas As SKCanvas, info As SKImageInfo, ctx As JalriRexContext)
            RaiseEvent RenderAfterOverlay(canvas, info, ctx)
        End Sub

        ''' <summary>
        ''' Passed to the core service builder as the rebuild delegate. The caller's callback runs
        ''' first and then the current composition is rebuilt; either step is skipped when its
        ''' target is absent.
        ''' </summary>
        Private Sub RebuildCore()
            If _rebuildCallback IsNot Nothing Then _rebuildCallback()
            If _compositionCoordinator IsNot Nothing Then _compositionCoordinator.RebuildCurrent()
        End Sub

        Private Sub OnResizeBeginCore()
            RaiseEvent ResizeBegin()
        End Sub

        ''' <summary>
        ''' Handler for the type-level size profile change. It runs the full refresh, including the
        ''' composition rebuild and the repaint.
        ''' </summary>
        Private Sub RuntimeSizeProfile_CurrentChanged(sender As Object, e As DRAVOLIOSizeProfileChangedEventArgs)
            RefreshSizeLayoutForRuntimeProfile()
        End Sub

        ''' <summary>
        ''' The three callers differ only in flags and boundary name. Size profile and control
        ''' changes rebuild composition and repaint, while theme changes rebuild composition but
        ''' request no repaint here.
        ''' </summary>
        Friend Sub RefreshSizeLayoutForRuntimeProfile()
            RequestRetainedSizeLayoutRefresh("RuntimeSizeProfile", True, True, "RootHost.SizeProfile")
        End Sub

        Friend Sub RequestSizeLayoutRefreshFromControl(reason As String)
            RequestRetainedSizeLayoutRefresh(reason, True, True, "RootHost.Control")
        End Sub

        Private Sub RequestSizeLayoutRefreshFromTheme(reason As String)
            RequestRetainedSizeLayoutRefresh(reason, True, False, "RootHost.Theme")
        End Sub

        ''' <summary>
        ''' Runs four steps in order, each in its own Try so that one failure does not stop the
        ''' rest: invalidate layout slots, optionally rebuild composition, raise
        ''' SizeLayoutRefreshRequested, and optionally repaint. Failures are swallowed as
        ''' diagnostics under boundaryName plus a step suffix, so a theme-triggered slot failure is
        ''' reported as "RootHost.Theme.InvalidateLayoutSlots".
        ''' </summary>
        Private Sub RequestRetainedSizeLayoutRefresh(reason As String, rebuildComposition As Boolean, invalidateAfterRefresh As Boolean, boundaryName As String)
            If _disposed Then Return
            ' Listeners never receive Nothing as the reason. A Nothing boundary name falls back to
            ' "RootHost.SizeLayout".
            Dim safeReason = If(reason, String.Empty)
            Dim safeBoundaryName = If(boundaryName, "RootHost.SizeLayout")

            Try
                If _services IsNot Nothing AndAlso _services.ControlsLayer IsNot Nothing Then
                    _services.ControlsLayer.InvalidateLayoutSlotsInternal()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, safeBoundaryName & ".InvalidateLayoutSlots", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            If rebuildComposition Then
                Try
                    If _compositionCoordinator IsNot Nothing Then
                        _compositionCoordinator.RebuildCurrent()
                    End If
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(ex, safeBoundaryName & ".RebuildComposition", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                End Try
            End If

            Try
                ' If a handler throws, the exception is swallowed here. Handlers later in the
                ' invocation list are skipped, but the repaint step below still runs.
                RaiseEvent SizeLayoutRefreshRequested(safeReason)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, safeBoundaryName & ".SizeLayoutRefresh", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
            End Try

            If invalidateAfterRefresh Then
                Try
                    RequestInvalidate()
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowBoundary(ex, safeBoundaryName & ".SizeLayoutInvalidate", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Prefers the host runtime's RequestInvalidate(False). Only when services or the runtime
        ''' are absent, as during the service builder call in the constructor, does it invalidate
        ''' the GL control directly.
        ''' </summary>
        Friend Sub RequestInvalidate()
            If _disposed Then Return
            If _services IsNot Nothing AndAlso _services.Runtime IsNot Nothing Then
                _services.Runtime.RequestInvalidate(False)
                Return
            End If
            Try
                If _sk IsNot Nothing AndAlso Not _sk.IsDisposed Then _sk.Invalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Same structure as RequestInvalidate, but it routes to the runtime's InvalidateNow. The
        ''' fallback is the same plain control invalidation.
        ''' </summary>
        Friend Sub InvalidateNow()
            If _disposed Then Return
            If _services IsNot Nothing AndAlso _services.Runtime IsNot Nothing Then
                _services.Runtime.InvalidateNow()
                Return
            End If
            Try
                If _sk IsNot Nothing AndAlso Not _sk.IsDisposed Then _sk.Invalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Invalidates and then calls Control.Update, which makes WinForms paint the invalidated
        ''' area synchronously instead of waiting for the message loop. Update is skipped until the
        ''' control's handle exists, and each step swallows its own failures.
        ''' </summary>
        Friend Sub PresentFrameNow()
            If _disposed Then Return
            Try
                InvalidateNow()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try
            Try
                If _sk IsNot Nothing AndAlso Not _sk.IsDisposed AndAlso _sk.IsHandleCreated Then
                    _sk.Update()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Returns True when the action was run inline or queued. Returns False when the action is
        ''' Nothing, the host is disposed, the control has no live handle, or marshaling threw. On
        ''' the UI thread the action runs synchronously before this method returns.
        ''' </summary>
        Friend Function PostToUiThreadCore(action As Action) As Boolean
            If action Is Nothing Then Return False
            If _disposed Then Return False
            If _sk Is Nothing OrElse _sk.IsDisposed OrElse Not _sk.IsHandleCreated Then Return False

            Try
                If _sk.InvokeRequired Then
                    ' BeginInvoke does not wait, so the host may be disposed by the time the
                    ' action runs. The queued wrapper checks _disposed again and drops the action
                    ' in that case.
                    _sk.BeginInvoke(New MethodInvoker(Sub()
                                                          If Not _disposed Then action()
                                                      End Sub))
                Else
                    action()
                End If
                Return True
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "DRAVOLIOSkiaRootHost.PostToUiThread", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Safe to call more than once: the flag is set before any cleanup, so repeated or
        ''' reentrant calls return at once and the guarded entry points stop working. Each part is
        ''' released in its own Try, so a failure is swallowed under a boundary name and the
        ''' remaining parts are still released.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            Try
                ' Unhooked first so that a profile change raised during teardown cannot reach this
                ' host.
                RemoveHandler DRAVOLIORuntimeSizeProfileService.CurrentChangedInternal, AddressOf RuntimeSizeProfile_CurrentChanged
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "RootHost.Dispose.SizeProfile")
            End Try
            Try
                If _services IsNot Nothing Then DRAVOLIOCommandActionsOverflowPresenterRegistry.Unregister(_services.ThemeHost)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "RootHost.Dispose.CommandActionsOverflow")
            End Try

            ' The top bar, lifecycle, tooltips and float runtime are released before the theme,
            ' composition and services they were built on. The surface coordinator, which owns the
            ' GL control, is released last.
            Try
                If _topBarCoordinator IsNot Nothing Then _topBarCoordinator.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "RootHost.Dispose.TopBar")
            End Try

            Try
                If _lifecycleCoordinator IsNot Nothing Then _lifecycleCoordinator.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "RootHost.Dispose.Lifecycle")
            End Try

            Try
                If _tooltips IsNot Nothing Then _tooltips.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "RootHost.Dispose.Tooltips")
            End Try

            Try
                If _floatRuntimeCoordinator IsNot Nothing Then _floatRuntimeCoordinator.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "RootHost.Dispose.FloatRuntime")
            End Try

            Try
                If _themeCoordinator IsNot Nothing Then _themeCoordinator.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "RootHost.Dispose.Theme")
            End Try

            Try
                If _compositionCoordinator IsNot Nothing Then _compositionCoordinator.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "RootHost.Dispose.Composition")
            End Try

            Try
                If _services IsNot Nothing Then _services.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "RootHost.Dispose.Services")
            End Try

            Try
                If _surfaceCoordinator IsNot Nothing Then _surfaceCoordinator.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, "RootHost.Dispose.Surface")
            End Try
        End Sub

    End Class
End Namespace
