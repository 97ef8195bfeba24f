' Builds the application-level facade over WinForms: a DRAVOLIOApplication creates and tracks
' windows bound to owner forms, and exposes theme, sizing and output facades. Process-wide runtime
' options are kept as one shared snapshot. That snapshot is replaced and read under a lock and
' pushed into the bootstrap, exception-handling and architecture services before every application
' and every window is created. The theme and sizing facades hold no state of their own and forward
' to static services, so all instances see one shared current theme and size profile. Theme events
' wrap each subscriber in an adapter kept in shared maps so that removal detaches the same
' adapter. AttachWindow ties a fresh application's lifetime to its owner form's FormClosed event.
Option Strict On
Option Explicit On

Imports System.Collections.Generic
Imports System.Windows.Forms
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Namespace ZenleNor.Application

    ''' <summary>
    ''' Top-level application entry point.
    ''' 
    ''' It owns:
    ''' - shared application theme facade
    ''' - one or more DRAVOLIOApplicationWindow instances
    ''' 
    ''' It does NOT own any control hierarchy.
    ''' That remains inside each DRAVOLIOApplicationWindow.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplication
        Implements IDisposable

        ''' <summary>
        ''' Runtime options are process-wide, shared by every DRAVOLIOApplication, and only read or
        ''' replaced under _runtimeGate.
        ''' </summary>
        Private Shared ReadOnly _runtimeGate As New Object()
        ''' <summary>
        ''' Starts as a default instance, so Create works before any ConfigureRuntime call and
        ''' applies the defaults: icon catalog registration on, every other flag off.
        ''' </summary>
        Private Shared _runtimeOptions As New DRAVOLIOApplicationRuntimeOptions()

        ''' <summary>
        ''' Filled by CreateWindow and shrunk by OnWindowDisposed when a window raises Disposed;
        ''' cleared at the end of Dispose.
        ''' </summary>
        Private ReadOnly _windows As New List(Of DRAVOLIOApplicationWindow)
        Private ReadOnly _theme As New DRAVOLIOApplicationTheme()
        Private ReadOnly _sizing As New DRAVOLIOApplicationSizing()
        ''' <summary>
        ''' Declared before _output on purpose: VB runs field initializers in declaration order, so
        ''' the gateway already exists when _output is constructed with it.
        ''' </summary>
        Private ReadOnly _outputGateway As New DRAVOLIOApplicationOutputGateway()
        Private ReadOnly _output As New DRAVOLIOApplicationOutput(_outputGateway)
        ''' <summary>
        ''' Set once by Dispose. After that, CreateWindow, GetWindowsSnapshot and
        ''' CreateLayeredSceneHost throw, Refresh does nothing and WindowCount reports 0.
        ''' </summary>
        Private _disposed As Boolean

        ''' <summary>
        ''' Private so that instances can only come from Create, which applies the runtime options
        ''' first.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Pushes the current options snapshot into the downstream services before the instance
        ''' exists; the stored options themselves are not changed.
        ''' </summary>
        Public Shared Function Create() As DRAVOLIOApplication
            ApplyRuntimeOptionsSnapshot()
            Return New DRAVOLIOApplication()
        End Function

        ''' <summary>
        ''' Stores a clone, so later edits to the caller's object do not alter the live snapshot.
        ''' Passing Nothing resets every flag to its default. Replacing and applying happen under
        ''' one lock hold, so no Create or CreateWindow can apply a snapshot in between.
        ''' </summary>
        Friend Shared Sub ConfigureRuntime(options As DRAVOLIOApplicationRuntimeOptions)
            SyncLock _runtimeGate
                _runtimeOptions = If(options Is Nothing, New DRAVOLIOApplicationRuntimeOptions(), options.Clone())
                ApplyRuntimeOptionsSnapshotLocked()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Returns a clone, so a caller can edit it and hand it back to ConfigureRuntime without
        ''' touching the live options.
        ''' </summary>
        Friend Shared Function GetRuntimeOptionsSnapshot() As DRAVOLIOApplicationRuntimeOptions
            SyncLock _runtimeGate
                Return _runtimeOptions.Clone()
            End SyncLock
        End Function

        ''' <summary>
        ''' Locking wrapper for Create and CreateWindow; ConfigureRuntime already holds the gate and
        ''' calls the Locked variant directly.
        ''' </summary>
        Private Shared Sub ApplyRuntimeOptionsSnapshot()
            SyncLock _runtimeGate
                ApplyRuntimeOptionsSnapshotLocked()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Caller must hold _runtimeGate. Sends all eight flags to three services. Because this
        ''' runs again on every CreateWindow, options changed between two windows take effect for
        ''' the next window.
        ''' </summary>
        Private Shared Sub ApplyRuntimeOptionsSnapshotLocked()
            ZenleNorRuntimeBootstrapOptions.Configure(
                _runtimeOptions.WriteArchitectureReportsOnStartup,
                _runtimeOptions.WriteDeepArchitectureReportsOnStartup,
                _runtimeOptions.RegisterDefaultIconCatalogOnStartup,
                _runtimeOptions.EnableDiagnosticsDiskLogging)
            DRAVOLIOExceptionSilencer.ConfigureStrictness(
                _runtimeOptions.ThrowOnSwallowedException,
                _runtimeOptions.ThrowOnLifecycleBreakingException,
                _runtimeOptions.TraceRepeatedBoundaryExceptions)

            DRAVOLIOArchitectureRuntime.ConfigureConstructionProbeStrictMode(
                _runtimeOptions.FailFastOnContractlessControlConstruction)
        End Sub

        ''' <summary>
        ''' A per-instance facade object, but its members read the shared theme state, so two
        ''' applications always report the same theme.
        ''' </summary>
        Public ReadOnly Property Theme As DRAVOLIOApplicationTheme
            Get
                Return _theme
            End Get
        End Property

        ''' <summary>
        ''' Same shape as Theme: a per-instance wrapper over the static size-profile service.
        ''' </summary>
        Public ReadOnly Property Sizing As DRAVOLIOApplicationSizing
            Get
                Return _sizing
            End Get
        End Property

        Public ReadOnly Property Output As DRAVOLIOApplicationOutput
            Get
                Return _output
            End Get
        End Property

        ''' <summary>
        ''' Friend access to the same gateway object that Output was built on.
        ''' </summary>
        Friend ReadOnly Property OutputGateway As DRAVOLIOApplicationOutputGateway
            Get
                Return _outputGateway
            End Get
        End Property

        ''' <summary>
        ''' Creates a window docked into owner, registers it for tracking and disposal, and
        ''' optionally sets it up.
        ''' </summary>
        Public Function CreateWindow(
            owner As Form,
            Optional dockStyle As DockStyle = DockStyle.Fill,
            Optional autoHookPointerInput As Boolean = True,
            Optional setupImmediately As Boolean = True,
            Optional rebuildCallback As Action = Nothing) As DRAVOLIOApplicationWindow

            ' Checked first, so a disposed application neither validates arguments nor touches
            ' runtime options.
            ThrowIfDisposed()

            If owner Is Nothing Then
                Throw New ArgumentNullException(NameOf(owner))
            End If

            ' Re-applied here so the window is constructed under the latest ConfigureRuntime
            ' settings, not only those from Create.
            ApplyRuntimeOptionsSnapshot()

            Dim window As New DRAVOLIOApplicationWindow(
                owner,
                dockStyle,
                autoHookPointerInput,
                rebuildCallback)

            ' Subscribed before the window is added, so once a tracked window is disposed it drops
            ' out of Refresh, WindowCount and Dispose.
            AddHandler window.Disposed, AddressOf OnWindowDisposed
            _windows.Add(window)

            ' When setupImmediately is False, the window is tracked and returned without Setup,
            ' and calling it is left to the caller.
            If setupImmediately Then
                window.Setup()
            End If

            Return window
        End Function

        ''' <summary>
        ''' Convenience path: one new application per window, disposed together with the owner form.
        ''' </summary>
        Public Shared Function AttachWindow(
            owner As Form,
            Optional dockStyle As DockStyle = DockStyle.Fill,
            Optional autoHookPointerInput As Boolean = True,
            Optional setupImmediately As Boolean = True,
            Optional rebuildCallback As Action = Nothing,
            Optional configure As Action(Of DRAVOLIOApplicationWindow) = Nothing) As DRAVOLIOApplicationWindow

            If owner Is Nothing Then
                Throw New ArgumentNullException(NameOf(owner))
            End If

            ' Each attached window gets its own DRAVOLIOApplication. It lives until the owner form
            ' closes.
            Dim application = Create()

            ' If CreateWindow, Setup or configure throws, the new application is disposed, taking
            ' any window it already created with it, and the exception is rethrown.
            Try
                Dim window = application.CreateWindow(
                    owner,
                    dockStyle,
                    autoHookPointerInput,
                    setupImmediately,
                    rebuildCallback)

                ' Runs after Setup when setupImmediately is True, so configure sees a window that
                ' is already set up.
                If configure IsNot Nothing Then
                    configure(window)
                End If

                ' Hooked only after everything succeeded. The lambda captures application, so the
                ' form's event keeps it reachable until the form closes.
                AddHandler owner.FormClosed,
                    Sub(sender As Object, args As FormClosedEventArgs)
                        application.Dispose()
                    End Sub

                Return window
            Catch
                application.Dispose()
                Throw
            End Try
        End Function

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Public ReadOnly Property WindowCount As Integer
            Get
                ' Checked explicitly, although Dispose also clears the list.
                If _disposed Then Return 0
                Return _windows.Count
            End Get
        End Property

        ''' <summary>
        ''' Returns a copy, so callers can enumerate it while windows dispose and remove themselves
        ''' from _windows.
        ''' </summary>
        Friend Function GetWindowsSnapshot() As DRAVOLIOApplicationWindow()
            ThrowIfDisposed()
            Return _windows.ToArray()
        End Function

        Public Sub Refresh()
            If _disposed Then Return

            ' Iterates a copy, so the loop stays valid if a window is disposed during the pass and
            ' OnWindowDisposed removes it from _windows.
            Dim windows = _windows.ToArray()
            For Each window In windows
                If window IsNot Nothing Then
                    window.Refresh()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Keeps _windows limited to live windows, whether a window is disposed by its owner or by
        ''' this application's Dispose.
        ''' </summary>
        Private Sub OnWindowDisposed(sender As Object, e As EventArgs)
            Dim window = TryCast(sender, DRAVOLIOApplicationWindow)
            If window Is Nothing Then Return

            ' Detaching stops the window's event from holding a reference to this application.
            RemoveHandler window.Disposed, AddressOf OnWindowDisposed
            _windows.Remove(window)
        End Sub

        Private Sub ThrowIfDisposed()
            If _disposed Then
                Throw New ObjectDisposedException(NameOf(DRAVOLIOApplication))
            End If
        End Sub

        ''' <summary>
        ''' Builds a layered scene host that is not added to _windows, so Dispose does not dispose
        ''' it; its lifetime belongs to the caller. renderPadding and supersampleScale are passed
        ''' through unchanged, with defaults of 2 each.
        ''' </summary>
        Friend Function CreateLayeredSceneHost(
            owner As Form,
            drawScene As DRAVOLIOApplicationLayeredSceneHost.DrawSceneCallback,
            Optional renderPadding As Integer = 2,
            Optional supersampleScale As Integer = 2) As DRAVOLIOApplicationLayeredSceneHost

            ThrowIfDisposed()

            If owner Is Nothing Then
                Throw New ArgumentNullException(NameOf(owner))
            End If

            If drawScene Is Nothing Then
                Throw New ArgumentNullException(NameOf(drawScene))
            End If

            Return New DRAVOLIOApplicationLayeredSceneHost(owner, drawScene, renderPadding, supersampleScale)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            ' Set before the loop, so a re-entrant Dispose call during window disposal returns
            ' immediately.
            _disposed = True

            ' Copied because each window.Dispose raises Disposed, and OnWindowDisposed then
            ' removes that window from _windows while the loop is running.
            Dim windows = _windows.ToArray()
            For Each window In windows
                Try
                    If window IsNot Nothing Then
                        window.Dispose()
                    End If
                Catch ex As Exception
                    ' Exceptions are caught per window, so one failing window does not stop
                    ' disposal of the rest; each is handed to SwallowBoundary as diagnostic-only.
                    DRAVOLIOExceptionSilencer.SwallowBoundary(ex, Nothing, DRAVOLIOExceptionHandlingCategory.DiagnosticOnly)
                End Try
            Next

            ' Clears whatever is left, such as a window whose Dispose threw before it raised
            ' Disposed.
            _windows.Clear()
        End Sub
    End Class

    ''' <summary>
    ''' Mutable option bag; ConfigureRuntime and GetRuntimeOptionsSnapshot exchange clones of it,
    ''' never the live instance.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationRuntimeOptions
        Friend Property WriteArchitectureReportsOnStartup As Boolean = False
        Friend Property WriteDeepArchitectureReportsOnStartup As Boolean = False
        Friend Property RegisterDefaultIconCatalogOnStartup As Boolean = True
        Friend Property EnableDiagnosticsDiskLogging As Boolean = False
        Friend Property ThrowOnSwallowedException As Boolean = False
        Friend Property ThrowOnLifecycleBreakingException As Boolean = False
        Friend Property TraceRepeatedBoundaryExceptions As Boolean = False
        Friend Property FailFastOnContractlessControlConstruction As Boolean = False

        ''' <summary>
        ''' Copies each property by hand. A new property must be added here, or every clone, and so
        ''' every configured snapshot, silently falls back to that property's default.
        ''' </summary>
        Friend Function Clone() As DRAVOLIOApplicationRuntimeOptions
            Return New DRAVOLIOApplicationRuntimeOptions() With {
                .WriteArchitectureReportsOnStartup = Me.WriteArchitectureReportsOnStartup,
                .WriteDeepArchitectureReportsOnStartup = Me.WriteDeepArchitectureReportsOnStartup,
                .RegisterDefaultIconCatalogOnStartup = Me.RegisterDefaultIconCatalogOnStartup,
                .EnableDiagnosticsDiskLogging = Me.EnableDiagnosticsDiskLogging,
                .ThrowOnSwallowedException = Me.ThrowOnSwallowedException,
                .ThrowOnLifecycleBreakingException = Me.ThrowOnLifecycleBreakingException,
                .TraceRepeatedBoundaryExceptions = Me.TraceRepeatedBoundaryExceptions,
                .FailFastOnContractlessControlConstruction = Me.FailFastOnContractlessControlConstruction
            }
        End Function
    End Class

    ''' <summary>
    ''' Stateless wrapper over the static DRAVOLIORuntimeSizeProfileService, so every instance reads and
    ''' changes the same profile state.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationSizing
        ''' <summary>
        ''' Friend, so only code in this assembly, such as DRAVOLIOApplication, can create one.
        ''' </summary>
        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Subscriptions go straight onto the static service event, so a handler stays attached
        ''' after this wrapper is gone until it is removed explicitly. Nothing handlers are ignored.
        ''' </summary>
        Public Custom Event CurrentChanged As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs)
            AddHandler(value As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs))
                If value IsNot Nothing Then
                    AddHandler DRAVOLIORuntimeSizeProfileService.CurrentChangedInternal, value
                End If
            End AddHandler

            RemoveHandler(value As EventHandler(Of DRAVOLIOSizeProfileChangedEventArgs))
                If value IsNot Nothing Then
                    RemoveHandler DRAVOLIORuntimeSizeProfileService.CurrentChangedInternal, value
                End If
            End RemoveHandler

            RaiseEvent(sender As Object, e As DRAVOLIOSizeProfileChangedEventArgs)
            End RaiseEvent
        End Event

        Public ReadOnly Property Current As DRAVOLIOSizeProfile
            Get
                Return DRAVOLIORuntimeSizeProfileService.Current
            End Get
        End Property

        Public ReadOnly Property CurrentKind As DRAVOLIOSizeProfileKind
            Get
                Return DRAVOLIORuntimeSizeProfileService.CurrentKind
            End Get
        End Property

        Public Function [GetAll]() As IReadOnlyList(Of DRAVOLIOSizeProfile)
            Return DRAVOLIORuntimeSizeProfileService.GetAllProfiles()
        End Function

        ''' <summary>
        ''' Each Try, Use and ApplyAndSave overload forwards unchanged; the failure behaviour of
        ''' each pair is decided by the service.
        ''' </summary>
        Public Function TryUse(kind As DRAVOLIOSizeProfileKind) As Boolean
            Return DRAVOLIORuntimeSizeProfileService.TryUse(kind)
        End Function

        Public Function TryUse(profile As DRAVOLIOSizeProfile) As Boolean
            Return DRAVOLIORuntimeSizeProfileService.TryUse(profile)
        End Function

        Public Sub Use(kind As DRAVOLIOSizeProfileKind)
            DRAVOLIORuntimeSizeProfileService.Use(kind)
        End Sub

        Public Sub Use(profile As DRAVOLIOSizeProfile)
            DRAVOLIORuntimeSizeProfileService.Use(profile)
        End Sub

        Public Function TryApplyAndSave(kind As DRAVOLIOSizeProfileKind) As Boolean
            Return DRAVOLIORuntimeSizeProfileService.TryApplyAndSave(kind)
        End Function

        Public Function TryApplyAndSave(profile As DRAVOLIOSizeProfile) As Boolean
            Return DRAVOLIORuntimeSizeProfileService.TryApplyAndSave(profile)
        End Function

        Public Sub ApplyAndSave(kind As DRAVOLIOSizeProfileKind)
            DRAVOLIORuntimeSizeProfileService.ApplyAndSave(kind)
        End Sub

        Public Sub ApplyAndSave(profile As DRAVOLIOSizeProfile)
            DRAVOLIORuntimeSizeProfileService.ApplyAndSave(profile)
        End Sub

        ''' <summary>
        ''' Returns the service's Boolean result unchanged.
        ''' </summary>
        Public Function SaveCurrent() As Boolean
            Return DRAVOLIORuntimeSizeProfileService.SaveCurrent()
        End Function

        Public Sub Reset()
            DRAVOLIORuntimeSizeProfileService.Reset()
        End Sub
    End Class

    ''' <summary>
    ''' Carries old and new theme to CurrentThemeChanged subscribers; both are Nothing when the
    ''' underlying ThemeManager arguments were Nothing.
    ''' </summary>
    Public NotInheritable Class ZenleNorChangedEventArgs
        Inherits EventArgs

        Friend Sub New(oldTheme As IMASAppTheme, newTheme As IMASAppTheme)
            _OldTheme = oldTheme
            _NewTheme = newTheme
        End Sub

        Public ReadOnly Property OldTheme As IMASAppTheme
        Public ReadOnly Property NewTheme As IMASAppTheme
    End Class

    ''' <summary>
    ''' Shared DRAVOLIO application theme surface.
    ''' 
    ''' This object represents the application-level theme authority,
    ''' while ThemeManager remains the low-level implementation detail.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOApplicationTheme
        ''' <summary>
        ''' One lock guards all three adapter maps together with the matching AddHandler and
        ''' RemoveHandler calls on ThemeManager.
        ''' </summary>
        Private Shared ReadOnly _syncRoot As New Object()
        ''' <summary>
        ''' The theme events expose different delegate types from ThemeManager, so each subscriber
        ''' is wrapped. These maps keep the wrapper per subscriber so RemoveHandler can detach the
        ''' same wrapper. They are Shared, so every DRAVOLIOApplicationTheme instance shares one set of
        ''' subscriptions.
        ''' </summary>
        Private Shared ReadOnly _currentChangedAdapters As New Dictionary(Of Action(Of IMASAppTheme), ThemeManager.CurrentChangedCoreEventHandler)()
        Private Shared ReadOnly _currentThemeChangedAdapters As New Dictionary(Of EventHandler(Of ZenleNorChangedEventArgs), ThemeManager.CurrentThemeChangedCoreEventHandler)()
        Private Shared ReadOnly _themeRegisteredAdapters As New Dictionary(Of Action(Of IMASAppTheme), ThemeManager.ThemeRegisteredCoreEventHandler)()

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Keyed by delegate equality, so a second AddHandler with an equal delegate (same method
        ''' and target) is ignored. That differs from ordinary events: one RemoveHandler then fully
        ''' detaches it.
        ''' </summary>
        Public Custom Event CurrentChanged As Action(Of IMASAppTheme)
            AddHandler(value As Action(Of IMASAppTheme))
                If value Is Nothing Then Return

                SyncLock _syncRoot
                    If _currentChangedAdapters.ContainsKey(value) Then Return

                    ' Bridges ThemeManager's delegate type to the public Action by forwarding the
                    ' new theme unchanged.
                    Dim adapter As ThemeManager.CurrentChangedCoreEventHandler =
                        Sub(newTheme As IMASAppTheme)
                            value(newTheme)
                        End Sub

                    _currentChangedAdapters(value) = adapter
                    AddHandler ThemeManager.CurrentChangedCore, adapter
                End SyncLock
            End AddHandler

            RemoveHandler(value As Action(Of IMASAppTheme))
                If value Is Nothing Then Return

                SyncLock _syncRoot
                    Dim adapter As ThemeManager.CurrentChangedCoreEventHandler = Nothing
                    ' Removing a handler that was never added, or was already removed, is a silent
                    ' no-op.
                    If Not _currentChangedAdapters.TryGetValue(value, adapter) Then Return

                    RemoveHandler ThemeManager.CurrentChangedCore, adapter
                    _currentChangedAdapters.Remove(value)
                End SyncLock
            End RemoveHandler

            RaiseEvent(newTheme As IMASAppTheme)
            End RaiseEvent
        End Event

        ''' <summary>
        ''' Same adapter pattern; every raise builds a new ZenleNorChangedEventArgs for each
        ''' subscriber.
        ''' </summary>
        Public Custom Event CurrentThemeChanged As EventHandler(Of ZenleNorChangedEventArgs)
            AddHandler(value As EventHandler(Of ZenleNorChangedEventArgs))
                If value Is Nothing Then Return

                SyncLock _syncRoot
                    If _currentThemeChangedAdapters.ContainsKey(value) Then Return

                    Dim adapter As ThemeManager.CurrentThemeChangedCoreEventHandler =
                        Sub(sender As Object, e As ThemeManager.CurrentThemeChangedEventArgs)
                            ' Guards against a Nothing argument from ThemeManager by passing
                            ' Nothing for both themes instead of failing.
                            value(sender, New ZenleNorChangedEventArgs(If(e Is Nothing, Nothing, e.OldTheme), If(e Is Nothing, Nothing, e.NewTheme)))
                        End Sub

                    _currentThemeChangedAdapters(value) = adapter
                    AddHandler ThemeManager.CurrentThemeChangedCore, adapter
                End SyncLock
            End AddHandler

            RemoveHandler(value As EventHandler(Of ZenleNorChangedEventArgs))
                If value Is Nothing Then Return

                SyncLock _syncRoot
                    Dim adapter As ThemeManager.CurrentThemeChangedCoreEventHandler = Nothing
                    If Not _currentThemeChangedAdapters.TryGetValue(value, adapter) Then Return

                    RemoveHandler ThemeManager.CurrentThemeChangedCore, adapter
                    _currentThemeChangedAdapters.Remove(value)
                End SyncLock
            End RemoveHandler

            RaiseEvent(sender As Object, e As ZenleNorChangedEventArgs)
            End RaiseEvent
        End Event

        ''' <summary>
        ''' Same adapter and de-duplication pattern, over ThemeManager's registration event.
        ''' </summary>
        Public Custom Event ThemeRegistered As Action(Of IMASAppTheme)
            AddHandler(value As Action(Of IMASAppTheme))
                If value Is Nothing Then Return

                SyncLock _syncRoot
                    If _themeRegisteredAdapters.ContainsKey(value) Then Return

                    Dim adapter As ThemeManager.ThemeRegisteredCoreEventHandler =
                        Sub(theme As IMASAppTheme)
                            value(theme)
                        End Sub

                    _themeRegisteredAdapters(value) = adapter
                    AddHandler ThemeManager.ThemeRegisteredCore, adapter
                End SyncLock
            End AddHandler

            RemoveHandler(value As Action(Of IMASAppTheme))
                If value Is Nothing Then Return

                SyncLock _syncRoot
                    Dim adapter As ThemeManager.ThemeRegisteredCoreEventHandler = Nothing
                    If Not _themeRegisteredAdapters.TryGetValue(value, adapter) Then Return

                    RemoveHandler ThemeManager.ThemeRegisteredCore, adapter
                    _themeRegisteredAdapters.Remove(value)
                End SyncLock
            End RemoveHandler

            RaiseEvent(theme As IMASAppTheme)
            End RaiseEvent
        End Event

        Friend Shared ReadOnly Property CurrentCore As IMASAppTheme
            Get
                Return ThemeManager.CurrentCore
            End Get
        End Property

        ''' <summary>
        ''' Returns String.Empty, not Nothing, when no theme is current, so callers can compare it
        ''' without a null check.
        ''' </summary>
        Friend Shared ReadOnly Property CurrentIdCore As String
            Get
                Dim currentTheme = CurrentCore

                If currentTheme Is Nothing Then
                    Return String.Empty
                End If

                Return currentTheme.Id
            End Get
        End Property

        ''' <summary>
        ''' Same Empty fallback as CurrentIdCore.
        ''' </summary>
        Friend Shared ReadOnly Property CurrentDisplayNameCore As String
            Get
                Dim currentTheme = CurrentCore

                If currentTheme Is Nothing Then
                    Return String.Empty
                End If

                Return currentTheme.DisplayName
            End Get
        End Property

        Friend Shared Function GetAllCore() As IReadOnlyList(Of IMASAppTheme)
            Return ThemeManager.GetAllThemesCore()
        End Function

        ''' <summary>
        ''' Blank or whitespace ids return Nothing without querying ThemeManager.
        ''' </summary>
        Friend Shared Function GetByIdCore(id As String) As IMASAppTheme
            If String.IsNullOrWhiteSpace(id) Then
                Return Nothing
            End If

            Return ThemeManager.GetByIdCore(id)
        End Function

        ''' <summary>
        ''' Blank ids return False without calling ThemeManager; otherwise returns whatever
        ''' TryApplyThemeCore reports.
        ''' </summary>
        Friend Shared Function TryUseCore(id As String) As Boolean
            If String.IsNullOrWhiteSpace(id) Then
                Return False
            End If

            Return ThemeManager.TryApplyThemeCore(id)
        End Function

        ''' <summary>
        ''' Throwing form of TryUseCore: a blank id gives ArgumentException, and any False from
        ''' TryApplyThemeCore is reported as an InvalidOperationException naming the id.
        ''' </summary>
        Friend Shared Sub UseCore(id As String)
            If String.IsNullOrWhiteSpace(id) Then
                Throw New ArgumentException("Theme id cannot be null, empty, or whitespace.", NameOf(id))
            End If

            If Not TryUseCore(id) Then
                Throw New InvalidOperationException("Theme '" & id & "' is not registered.")
            End If
        End Sub

        ''' <summary>
        ''' Rejects Nothing here, before forwarding to ThemeManager.
        ''' </summary>
        Friend Shared Sub RegisterCore(theme As IMASAppTheme)
            If theme Is Nothing Then
                Throw New ArgumentNullException(NameOf(theme))
            End If

            ThemeManager.RegisterCore(theme)
        End Sub

        ''' <summary>
        ''' Instance members only forward to the Shared cores, so every DRAVOLIOApplicationTheme sees the
        ''' same current theme.
        ''' </summary>
        Public ReadOnly Property Current As IMASAppTheme
            Get
                Return CurrentCore
            End Get
        End Property

        Public ReadOnly Property CurrentId As String
            Get
                Return CurrentIdCore
            End Get
        End Property

        Public ReadOnly Property CurrentDisplayName As String
            Get
                Return CurrentDisplayNameCore
            End Get
        End Property

        ''' <summary>
        ''' Instance methods forward to the Shared cores, so validation lives only in the Core
        ''' methods.
        ''' </summary>
        Public Function [GetAll]() As IReadOnlyList(Of IMASAppTheme)
            Return GetAllCore()
        End Function

        Public Function GetById(id As String) As IMASAppTheme
            Return GetByIdCore(id)
        End Function

        Public Function TryUse(id As String) As Boolean
            Return TryUseCore(id)
        End Function

        Public Sub Use(id As String)
            UseCore(id)
        End Sub

        Public Sub Register(theme As IMASAppTheme)
            RegisterCore(theme)
        End Sub
    End Class

End Namespace
