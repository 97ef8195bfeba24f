' Opens the application settings as its own borderless window placed over an owner application
' window, and ties that window's whole lifetime to one object. The constructor builds everything
' in a fixed order: it forces the page options, creates the form, wraps the form in a fresh
' DRAVOLIOApplication window, attaches and draws a custom top bar, and asks that inner window to
' build the settings page. Closing the form in any way (Escape, Close, or the page's
' CloseRequested callback) raises FormClosed, which runs Dispose. The page can record why it
' closed through RequestCloseFromPage before the form shuts.
Imports System.Drawing
Imports System.Windows.Forms
Imports ZenleNor.Components
Imports ZenleNor.Components.DropDownMenu
Imports ZenleNor.Diagnostics
Imports SkiaSharp

Namespace ZenleNor.Application

    Friend NotInheritable Class DRAVOLIOApplicationSettingsWindowSession
        Implements IDisposable

        Private ReadOnly _ownerWindow As DRAVOLIOApplicationWindow
        Private ReadOnly _pageOptions As DRAVOLIOApplicationSettingsPageOptions
        ''' <summary>
        ''' The session creates and disposes _form, _application and _topBar itself. _window is
        ''' created from _application, so it goes away when _application is disposed.
        ''' </summary>
        Private ReadOnly _form As Form
        Private ReadOnly _application As DRAVOLIOApplication
        Private ReadOnly _window As DRAVOLIOApplicationWindow
        Private ReadOnly _topBar As DRAVOLIOTopBarComponent

        ''' <summary>
        ''' Stays None unless the page calls RequestCloseFromPage. Closing with Escape or through
        ''' Close() leaves it unchanged.
        ''' </summary>
        Private _closeReason As DRAVOLIOApplicationSettingsCloseReason = DRAVOLIOApplicationSettingsCloseReason.None
        Private _disposed As Boolean

        Friend Sub New(ownerWindow As DRAVOLIOApplicationWindow, pageOptions As DRAVOLIOApplicationSettingsPageOptions)
            If ownerWindow Is Nothing Then
                Throw New ArgumentNullException(NameOf(ownerWindow))
            End If

            If ownerWindow.IsDisposed Then
                Throw New ArgumentException("The owning DRAVOLIOApplicationWindow is disposed.", NameOf(ownerWindow))
            End If

            _ownerWindow = ownerWindow
            ' The options are forced into the window-hosted shape and given the close callback
            ' before any UI exists, so the page built later already reports back to this session.
            _pageOptions = PreparePageOptions(pageOptions)
            _pageOptions.CloseRequested = AddressOf RequestCloseFromPage

            _form = CreateOwnedForm(ownerWindow, _pageOptions)
            _application = DRAVOLIOApplication.Create()
            ' The new window fills the borderless form, so the form's client area becomes the
            ' drawing surface for both the top bar and the settings page.
            _window = _application.CreateWindow(_form, DockStyle.Fill, True, True, Nothing)

            _window.Chrome.UseSoftShadow(DRAVOLIOWindowChromeOptions.SoftRounded())

            _topBar = CreateTopBar(_form.Text)
            ' The bar's hit area comes from ResolveTopBarLogicalRect. The same fixed height is
            ' painted by DrawTopBar during BeforeControls, which keeps the clickable area and the
            ' drawn bar in line.
            _window.Shell.AttachTopBar(_topBar, AddressOf ResolveTopBarLogicalRect, True)
            AddHandler _window.Rendering.BeforeControls, AddressOf DrawTopBar
            AddHandler _form.FormClosed, AddressOf SettingsForm_FormClosed

            Dim setupResult As DRAVOLIOApplicationSettingsPageResult = _window.Settings.ShowApplicationSettingsPage(_pageOptions)
            ' A missing or failed result releases everything built so far before throwing. The
            ' caller therefore never receives a session without a page, and the form is never left
            ' orphaned.
            If setupResult Is Nothing OrElse Not setupResult.Succeeded Then
                Dispose()
                Throw New InvalidOperationException("DRAVOLIO Application settings window could not build its settings page.")
            End If
        End Sub

        Friend ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Friend ReadOnly Property CloseReason As DRAVOLIOApplicationSettingsCloseReason
            Get
                Return _closeReason
            End Get
        End Property

        Friend ReadOnly Property Window As DRAVOLIOApplicationWindow
            Get
                Return _window
            End Get
        End Property

        Friend Sub Show()
            ThrowIfDisposed()

            ' The owner is looked up again here instead of reusing the lookup made in
            ' CreateOwnedForm, and it is checked for disposal. If the lookup throws, the exception
            ' is logged and the form is shown unowned.
            Dim owner As Form = Nothing
            Try
                owner = _ownerWindow.OwnerForm
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "ApplicationSettingsWindowSession.Show.ResolveOwner", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "Show")
                owner = Nothing
            End Try

            If owner IsNot Nothing AndAlso Not owner.IsDisposed Then
                _form.Show(owner)
            Else
                _form.Show()
            End If
        End Sub

        Friend Sub Activate()
            ThrowIfDisposed()

            ' A minimized form is restored first, so that activating it actually brings it back
            ' into view.
            If _form.WindowState = FormWindowState.Minimized Then
                _form.WindowState = FormWindowState.Normal
            End If

            _form.Activate()
            _form.BringToFront()
        End Sub

        Friend Sub Close()
            ' Once disposed this does nothing, so it is harmless after the form has already
            ' closed.
            If _disposed Then Return
            _form.Close()
        End Sub

        Private Shared Function PreparePageOptions(options As DRAVOLIOApplicationSettingsPageOptions) As DRAVOLIOApplicationSettingsPageOptions
            ' Normalize runs first, then the listed flags are overwritten whatever the caller
            ' asked for. Apply or Cancel always closes the window, and the page always clears
            ' existing controls and shows the sizing section and action buttons.
            Dim normalized As DRAVOLIOApplicationSettingsPageOptions = DRAVOLIOApplicationSettingsPageOptions.Normalize(options)
            normalized.ClearExistingControls = True
            normalized.IncludeSizingSection = True
            normalized.IncludeActionButtons = True
            normalized.CloseAfterApply = True
            normalized.CloseAfterCancel = True
            ' The same 43.74 logical value is also the top bar height in ResolveTopBarLogicalRect
            ' and DrawTopBar. All three must change together, or the page inset and the bar will
            ' disagree.
            normalized.ChromeTopInsetLogical = 43.74!
            Return normalized
        End Function

        Private Shared Function CreateOwnedForm(ownerWindow As DRAVOLIOApplicationWindow, options As DRAVOLIOApplicationSettingsPageOptions) As Form
            Dim owner As Form = Nothing
            Try
                owner = ownerWindow.OwnerForm
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "ApplicationSettingsWindowSession.CreateOwnedForm.ResolveOwner", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "CreateOwnedForm")
                owner = Nothing
            End Try

            ' A missing or whitespace-only title, such as "   ", trims to empty and becomes
            ' "Application settings". The result is used both as the form text and as the top bar
            ' title.
            Dim titleText As String = (If(options.Title, String.Empty)).Trim()
            If titleText.Length = 0 Then
                titleText = "Application settings"
            End If

            Dim settingsForm As New Form() With {
                .Text = titleText,
                .FormBorderStyle = FormBorderStyle.None,
                .StartPosition = FormStartPosition.Manual,
                .Size = New Size(780, 560),
                .MinimumSize = New Size(600, 400),
                .ShowIcon = False,
                .ShowInTaskbar = False,
                .ControlBox = False,
                .MaximizeBox = False,
                .MinimizeBox = False,
                .KeyPreview = True
            }

            ' The form is centred over the owner, with the offset clamped at zero. For example, an
            ' owner at (100,50) sized 1200x800 gives 100+(1200-780)\2=310 and 50+(800-560)\2=170.
            ' An owner only 600 wide gives offset 0, so the form lines up with the owner's left
            ' edge.
            If owner IsNot Nothing AndAlso Not owner.IsDisposed Then
                settingsForm.Location = New Point(
                    owner.Left + Math.Max(0, (owner.Width - settingsForm.Width) \ 2),
                    owner.Top + Math.Max(0, (owner.Height - settingsForm.Height) \ 2))
            Else
                ' Without a usable owner, the same clamped centring is applied to the primary
                ' screen's working area.
                Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
                settingsForm.Location = New Point(
                    area.Left + Math.Max(0, (area.Width - settingsForm.Width) \ 2),
                    area.Top + Math.Max(0, (area.Height - settingsForm.Height) \ 2))
            End If

            ' KeyPreview lets Escape reach this handler even when a child control has focus.
            ' Closing here flows through FormClosed into Dispose with CloseReason left at None.
            AddHandler settingsForm.KeyDown, Sub(sender As Object, e As KeyEventArgs)
                                                 If e IsNot Nothing AndAlso e.KeyCode = Keys.Escape Then
                                                     e.Handled = True
                                                     settingsForm.Close()
                                                 End If
                                             End Sub

            Return settingsForm
        End Function

        Private Function CreateTopBar(title As String) As DRAVOLIOTopBarComponent
            Return DRAVOLIOTopBarComponent.Default().
                WithTitle(title).
                WithoutLogo().
                WithMenu(Sub(menu As DRAVOLIODropDownMenuBuilder)
                             menu.AddAction("Close", "window.close", Nothing, True, "", DRAVOLIODropDownMenuItemIntent.Default)
                         End Sub)
        End Function

        ''' <summary>
        ''' The width is in logical units: the surface's pixel width divided by the scale. For
        ''' example, 1560 px at a scale of 2 gives 780.
        ''' </summary>
        Private Function ResolveTopBarLogicalRect() As SKRect
            Dim dpi As Single = ResolveDpi()
            Dim logicalWidth As Single = 0.0!

            If _window IsNot Nothing AndAlso Not _window.IsDisposed Then
                logicalWidth = CSng(_window.SurfaceSizePx.Width) / dpi
            End If

            ' If the window is gone or reports no width, the form's client width (at least 1) is
            ' used instead, so the rectangle is never empty.
            If logicalWidth <= 0.0! Then
                logicalWidth = Math.Max(1, _form.ClientSize.Width)
            End If

            Return New SKRect(0, 0, logicalWidth, 43.74!)
        End Function

        Private Sub DrawTopBar(renderContext As DRAVOLIOApplicationRenderContext)
            ' The render event can still fire during teardown, so drawing stops as soon as the
            ' session is disposed.
            If _disposed OrElse renderContext Is Nothing OrElse _topBar Is Nothing Then Return

            Dim dpi As Single = renderContext.Dpi
            ' A zero, negative, NaN or infinite scale falls back to 1 so the bar height stays
            ' finite and positive.
            If dpi <= 0.0! OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
                dpi = 1.0!
            End If

            ' The bounds are in device pixels. For example, a scale of 1.5 gives a height of
            ' 43.74*1.5=65.61 px, and the width is the render surface width, at least 1 px.
            Dim deviceBounds As New SKRect(
                0.0!,
                0.0!,
                CSng(Math.Max(1, renderContext.WidthPx)),
                43.74! * dpi)

            ' The time passed in is Environment.TickCount converted to seconds.
            _window.Rendering.DrawTopBar(renderContext, _topBar, deviceBounds, CSng(Environment.TickCount / 1000.0R))
        End Sub

        ''' <summary>
        ''' Same fallback as in DrawTopBar: any failure reading the window's Dpi, or a non-positive
        ''' or non-finite value, yields 1.
        ''' </summary>
        Private Function ResolveDpi() As Single
            Dim dpi As Single = 1.0!
            Try
                If _window IsNot Nothing AndAlso Not _window.IsDisposed Then
                    dpi = _window.Dpi
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex, "ApplicationSettingsWindowSession.ResolveDpi", DRAVOLIOExceptionHandlingCategory.DiagnosticOnly, "ResolveDpi")
                dpi = 1.0!
            End Try

            If dpi <= 0.0! OrElse Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) Then
                dpi = 1.0!
            End If
            Return dpi
        End Function

        ''' <summary>
        ''' The reason is stored before Close so that it can be read from CloseReason once
        ''' FormClosed has disposed the session.
        ''' </summary>
        Friend Sub RequestCloseFromPage(reason As DRAVOLIOApplicationSettingsCloseReason)
            If _disposed Then Return
            _closeReason = reason
            _form.Close()
        End Sub

        Private Sub SettingsForm_FormClosed(sender As Object, e As FormClosedEventArgs)
            Dispose()
        End Sub

        ''' <summary>
        ''' Repeated calls return at once, so FormClosed, the owner's settings object and the
        ''' constructor's failure path can all call this safely. Each release step is wrapped on its
        ''' own, so one failure does not stop the rest.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True

            Try
                ' The event handlers are detached first, so no top bar draw or second close
                ' handling reaches the session while its parts are being released.
                RemoveHandler _form.FormClosed, AddressOf SettingsForm_FormClosed
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
            End Try

            Try
                If _window IsNot Nothing Then
                    RemoveHandler _window.Rendering.BeforeControls, AddressOf DrawTopBar
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
            End Try

            Try
                ' The top bar is released before _application, because _application's window still
                ' draws that bar until the handler above is removed.
                _topBar?.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
            End Try

            Try
                _application?.Dispose()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
            End Try

            Try
                ' The form can already be disposed when this runs from FormClosed, hence the
                ' IsDisposed check.
                If _form IsNot Nothing AndAlso Not _form.IsDisposed Then
                    _form.Dispose()
                End If
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex, Nothing, "Dispose")
            End Try
        End Sub

        Private Sub ThrowIfDisposed()
            If _disposed Then
                Throw New ObjectDisposedException(NameOf(DRAVOLIOApplicationSettingsWindowSession))
            End If
        End Sub

    End Class

End Namespace
