' File path: Component/Navigation/FileExplorer/Toolbar/DRAVOLIOFileExplorerNavigationBar.vb

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOFileExplorerNavigationBar
        Inherits DRAVOLIOToolbar

        ' =========================================================
        ' ARCHITECTURE CONTRACT
        ' =========================================================
        Private Shared ReadOnly _contract As ZenleNor.Architecture.DRAVOLIOResolvedComponentContract =
            ZenleNor.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(
                GetType(DRAVOLIOFileExplorerNavigationBar))

        ' =========================================================
        ' PUBLIC / INTERNAL EVENTS
        ' =========================================================
        Friend Event ViewRequested As EventHandler
        ''' <summary>
        ''' Each navigation event is raised by OnToolbarButtonClicked when the clicked item's id
        ''' matches its button's id string. SearchTextChanged is relayed from the search box. None
        ''' of them carries data, so handlers read PathText or SearchText from the bar.
        ''' </summary>
        Friend Event BackRequested As EventHandler
        Friend Event ForwardRequested As EventHandler
        Friend Event UpRequested As EventHandler
        Friend Event RefreshRequested As EventHandler
        ''' <summary>
        ''' Raised on every TextChanged of the search box. That includes changes made through the
        ''' SearchText setter, which writes only when the text really differs.
        ''' </summary>
        Friend Event SearchTextChanged As EventHandler

        ' =========================================================
        ' INTERNAL CHILD CONTROLS
        ' =========================================================
        Private ReadOnly _btnBack As ZenleNor.Controls.GlyphButton
        ''' <summary>
        ''' Button fields are assigned once in the constructor and never replaced.
        ''' SyncChildEnabledState and Dispose dereference them without null checks.
        ''' </summary>
        Private ReadOnly _btnForward As ZenleNor.Controls.GlyphButton
        Private ReadOnly _btnUp As ZenleNor.Controls.GlyphButton
        Private ReadOnly _btnRefresh As ZenleNor.Controls.GlyphButton
        Private ReadOnly _searchBox As DRAVOLIOSearchTextBox
        Private ReadOnly _btnView As ZenleNor.Controls.GlyphButton
        Private ReadOnly _pathBox As DRAVOLIOPathDisplayBox

        ' =========================================================
        ' INTERNAL NAVIGATION STATE
        ' =========================================================
        Private _canGoBack As Boolean
        ''' <summary>
        ''' Capability flags are kept separate from the toolbar's own Enabled. SyncChildEnabledState
        ''' combines each one with Enabled into the matching button's EnabledEx. Back, forward and
        ''' up start False, so those buttons are unavailable until the host reports history or a
        ''' parent.
        ''' </summary>
        Private _canGoForward As Boolean
        Private _canGoUp As Boolean
        ''' <summary>
        ''' Refresh starts available, unlike the other navigation buttons.
        ''' </summary>
        Private _canRefresh As Boolean = True

        ''' <summary>
        ''' Sets the toolbar metrics before any item is added. It then adds five left-aligned icon
        ''' buttons, a spacer, the filling path box and the fixed-width right-aligned search box. It
        ''' wires the handlers and finally syncs enabled state.
        ''' </summary>
        Friend Sub New()

            ' ---------------------------------------------------------
            ' toolbar metrics
            ' ---------------------------------------------------------
            HorizontalPaddingDip = ZenleNor.Values.FileBrowserTokens.ExplorerNavigationToolbarHorizontalPadding
            VerticalInsetDip = ZenleNor.Values.FileBrowserTokens.ExplorerNavigationToolbarVerticalInset
            GapDip = ZenleNor.Values.FileBrowserTokens.ExplorerNavigationToolbarGap
            ItemHeightDip = ZenleNor.Values.FileBrowserTokens.ExplorerNavigationToolbarItemHeight

            ' ---------------------------------------------------------
            ' left navigation cluster
            ' ---------------------------------------------------------
            _btnBack = AddIconButtonInternal(
                "Back",
                ZenleNor.Icons.DRAVOLIOIconKind.Back,
                0.0F,
                DRAVOLIOToolbarItemAlignment.Left,
                ZenleNor.Icons.DRAVOLIOIconStyle.Outline)

            _btnForward = AddIconButtonInternal(
                "Forward",
                ZenleNor.Icons.DRAVOLIOIconKind.Forward,
                0.0F,
                DRAVOLIOToolbarItemAlignment.Left,
                ZenleNor.Icons.DRAVOLIOIconStyle.Outline)

            _btnUp = AddIconButtonInternal(
                "Up",
                ZenleNor.Icons.DRAVOLIOIconKind.Up,
                0.0F,
                DRAVOLIOToolbarItemAlignment.Left,
                ZenleNor.Icons.DRAVOLIOIconStyle.Outline)

            _btnRefresh = AddIconButtonInternal(
                "Refresh",
                ZenleNor.Icons.DRAVOLIOIconKind.Refresh,
                0.0F,
                DRAVOLIOToolbarItemAlignment.Left,
                ZenleNor.Icons.DRAVOLIOIconStyle.Outline)

            ' The view button always shows the DetailsView glyph. Nothing in this class changes
            ' the icon when the host changes view mode.
            _btnView = AddIconButtonInternal(
                "View",
                ZenleNor.Icons.DRAVOLIOIconKind.DetailsView,
                0.0F,
                DRAVOLIOToolbarItemAlignment.Left,
                ZenleNor.Icons.DRAVOLIOIconStyle.Outline)

            ' ---------------------------------------------------------
            ' path display
            ' ---------------------------------------------------------
            AddSpacer("NavigationToPathGap", ZenleNor.Values.FileBrowserTokens.ExplorerNavigationToPathGap, DRAVOLIOToolbarItemAlignment.Left)

            ' The path box is created here and handed to AddControl, while the buttons and search
            ' box come from the toolbar's own factory helpers.
            _pathBox = New DRAVOLIOPathDisplayBox With {
                .Name = "ExplorerPathBox"
            }

            ' Fill sizing lets the path box take the width left between the left cluster and the
            ' search box, down to ExplorerPathMinWidth.
            AddControl(
                "Path",
                _pathBox,
                0.0F,
                DRAVOLIOToolbarItemSizing.Fill,
                DRAVOLIOToolbarItemAlignment.Left,
                ZenleNor.Values.FileBrowserTokens.ExplorerPathMinWidth,
                0.0F)

            ' ---------------------------------------------------------
            ' search box
            ' ---------------------------------------------------------
            _searchBox = AddSearchBox(
                "Search",
                "Search in current folder...",
                ZenleNor.Values.FileBrowserTokens.ExplorerSearchWidth,
                DRAVOLIOToolbarItemSizing.Fixed,
                DRAVOLIOToolbarItemAlignment.Right,
                ZenleNor.Values.FileBrowserTokens.ExplorerSearchMinWidth,
                0.0F)

            ' ---------------------------------------------------------
            ' internal wiring
            ' ---------------------------------------------------------
            AddHandler ButtonClicked, AddressOf OnToolbarButtonClicked
            ' Search text changes surface as this bar's SearchTextChanged, with the bar as sender.
            ' When the search box gains focus, RequestFocus is called for it through the toolbar
            ' as well.
            AddHandler _searchBox.TextChanged, AddressOf OnSearchBoxTextChanged
            AddHandler _searchBox.GotFocus, AddressOf OnSearchBoxGotFocus

            ' Runs last because it touches every child field. Calling it before all children exist
            ' would dereference Nothing.
            SyncChildEnabledState()
        End Sub

        ' =========================================================
        ' PUBLIC PROPERTIES
        ' =========================================================

        Friend Property PathText As String
            Get
                Return _pathBox.Text
            End Get
            Set(value As String)
                ' Nothing is stored as an empty string. The value is assigned without comparing it
                ' to the current text first.
                _pathBox.Text = If(value, String.Empty)
            End Set
        End Property

        ''' <summary>
        ''' Exposes the path box itself, not a copy, so callers can change it directly.
        ''' </summary>
        Friend ReadOnly Property PathControl As DRAVOLIOPathDisplayBox
            Get
                Return _pathBox
            End Get
        End Property

        ''' <summary>
        ''' Exposes the live search box. Changes made through it still raise SearchTextChanged via
        ''' the wired handler.
        ''' </summary>
        Friend ReadOnly Property SearchControl As DRAVOLIOSearchTextBox
            Get
                Return _searchBox
            End Get
        End Property

        Friend Property CanGoBack As Boolean
            Get
                Return _canGoBack
            End Get
            Set(value As Boolean)
                ' Resyncs only on a real change, so repeatedly setting the same value does no
                ' work. The same pattern is used by CanGoForward, CanGoUp and CanRefresh.
                If _canGoBack <> value Then
                    _canGoBack = value
                    SyncChildEnabledState()
                End If
            End Set
        End Property

        Friend Property CanGoForward As Boolean
            Get
                Return _canGoForward
            End Get
            Set(value As Boolean)
                If _canGoForward <> value Then
                    _canGoForward = value
                    SyncChildEnabledState()
                End If
            End Set
        End Property

        Friend Property CanGoUp As Boolean
            Get
                Return _canGoUp
            End Get
            Set(value As Boolean)
                If _canGoUp <> value Then
                    _canGoUp = value
                    SyncChildEnabledState()
                End If
            End Set
        End Property

        Friend Property CanRefresh As Boolean
            Get
                Return _canRefresh
            End Get
            Set(value As Boolean)
                If _canRefresh <> value Then
                    _canRefresh = value
                    SyncChildEnabledState()
                End If
            End Set
        End Property

        Friend Property SearchText As String
            Get
                Return _searchBox.Text
            End Get
            Set(value As String)
                Dim normalizedValue As String = If(value, String.Empty)
                ' The comparison is ordinal and case-sensitive. For example, "abc" over "abc" is
                ' skipped, but "ABC" over "abc" is written.
                If Not String.Equals(_searchBox.Text, normalizedValue, StringComparison.Ordinal) Then
                    _searchBox.Text = normalizedValue
                End If
            End Set
        End Property

        Friend Property SearchPlaceholder As String
            Get
                Return _searchBox.Placeholder
            End Get
            Set(value As String)
                ' Nothing becomes an empty placeholder rather than being passed to the box.
                _searchBox.Placeholder = If(value, String.Empty)
            End Set
        End Property

        ''' <summary>
        ''' Returns False with bounds set to SKRect.Empty when the view button is missing, hidden,
        ''' or its resolved logical anchor is empty or 1 or less in either dimension. Otherwise it
        ''' returns True with those anchor bounds.
        ''' </summary>
        Friend Function TryGetViewButtonBoundsLogical(ByRef bounds As SkiaSharp.SKRect) As Boolean
            bounds = SkiaSharp.SKRect.Empty

            If _btnView Is Nothing Then
                Return False
            End If

            If Not _btnView.Visible Then
                Return False
            End If

            Dim anchorBounds As SkiaSharp.SKRect =
                ZenleNor.Layout.DRAVOLIOLayoutSlotBoundsResolver.ResolveFloatAnchorLogical(_btnView)

            ' Rejects degenerate anchors such as the 0 by 0 rect of a button that has not been
            ' laid out yet.
            If anchorBounds.IsEmpty OrElse anchorBounds.Width <= 1.0F OrElse anchorBounds.Height <= 1.0F Then
                Return False
            End If

            bounds = anchorBounds
            Return True
        End Function

        ''' <summary>
        ''' Gives direct access to the view button, bypassing TryGetViewButtonBoundsLogical's
        ''' visibility and size checks.
        ''' </summary>
        Friend ReadOnly Property ViewButtonInternal As ZenleNor.Controls.GlyphButton
            Get
                Return _btnView
            End Get
        End Property

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        ' =========================================================
        ' INTERNAL EVENT HANDLERS
        ' =========================================================
        Protected Overrides Function OnKeyDown(ctx As ZenleNor.Theming.JalriRexContext, keyCode As System.Windows.Forms.Keys) As Boolean
            ' With no context or a disabled bar, the key is reported as unhandled and the base
            ' handler is not consulted.
            If ctx Is Nothing OrElse Not Enabled Then Return False

            Select Case keyCode
                ' Tab always jumps to the search box and is consumed. It never reaches the base
                ' toolbar's handling.
                Case Keys.Tab
                    RequestFocus(_searchBox)
                    Return True

                Case Keys.Enter
                    ' Enter is swallowed only while the search box has focus. Otherwise it falls
                    ' through to the base handler like any other key.
                    If _searchBox.HasKeyboardFocus Then
                        Return True
                    End If
            End Select

            Return MyBase.OnKeyDown(ctx, keyCode)
        End Function

        Protected Overrides Function OnTextInput(ctx As ZenleNor.Theming.JalriRexContext, text As String) As Boolean
            If ctx Is Nothing Then Return False
            If String.IsNullOrEmpty(text) Then Return False

            ' Any non-empty typed text moves focus to the search box. The method still returns
            ' False, so the input is reported as unhandled rather than consumed here.
            RequestFocus(_searchBox)
            Return False
        End Function

        Protected Overrides Sub OnEnabledChanged()
            ' Base handling runs first, then the children are brought in line with the bar's new
            ' Enabled value.
            MyBase.OnEnabledChanged()
            SyncChildEnabledState()
        End Sub

        Private Sub SyncChildEnabledState()
            Dim toolbarEnabled = Enabled

            ' Plain Enabled mirrors only the toolbar. EnabledEx further requires the capability
            ' flag. For example, with the bar enabled and _canGoBack False, the back button gets
            ' Enabled True and EnabledEx False.
            _btnBack.Enabled = toolbarEnabled
            _btnForward.Enabled = toolbarEnabled
            _btnUp.Enabled = toolbarEnabled
            _btnRefresh.Enabled = toolbarEnabled
            _btnView.Enabled = toolbarEnabled
            _searchBox.Enabled = toolbarEnabled

            _btnBack.EnabledEx = toolbarEnabled AndAlso _canGoBack
            _btnForward.EnabledEx = toolbarEnabled AndAlso _canGoForward
            _btnUp.EnabledEx = toolbarEnabled AndAlso _canGoUp
            _btnRefresh.EnabledEx = toolbarEnabled AndAlso _canRefresh
            ' The view button and search box have no capability flag, so they follow the toolbar's
            ' Enabled alone.
            _btnView.EnabledEx = toolbarEnabled
        End Sub

        Private Sub OnToolbarButtonClicked(sender As Object, e As DRAVOLIOToolbarButtonClickedEventArgs)
            ' A null argument and any id not listed below are ignored without raising anything.
            If e Is Nothing Then Return

            Select Case e.Id
                Case "Back"
                    RaiseEvent BackRequested(Me, EventArgs.Empty)

                Case "Forward"
                    RaiseEvent ForwardRequested(Me, EventArgs.Empty)

                Case "Up"
                    RaiseEvent UpRequested(Me, EventArgs.Empty)

                Case "Refresh"
                    RaiseEvent RefreshRequested(Me, EventArgs.Empty)

                Case "View"
                    RaiseEvent ViewRequested(Me, EventArgs.Empty)
            End Select
        End Sub

        Private Sub OnSearchBoxTextChanged(sender As Object, e As EventArgs)
            RaiseEvent SearchTextChanged(Me, EventArgs.Empty)
        End Sub

        Private Sub OnSearchBoxGotFocus(sender As Object, e As EventArgs)
            ' Routes focus for the search box through the toolbar whenever the box gains focus by
            ' any path.
            RequestFocus(_searchBox)
        End Sub

        ' =========================================================
        ' INTERNAL DISPOSE
        ' =========================================================
        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Each handler is removed in its own Try, so a failure removing one still lets the
            ' others be removed. Errors are passed to the silencer instead of propagating out of
            ' Dispose.
            If disposing Then
                Try
                    RemoveHandler ButtonClicked, AddressOf OnToolbarButtonClicked
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                        ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FileExplorer\Toolbar\DRAVOLIOFileExplorerNavigationBar.vb", 339)
                End Try

                Try
                    RemoveHandler _searchBox.TextChanged, AddressOf OnSearchBoxTextChanged
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                        ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FileExplorer\Toolbar\DRAVOLIOFileExplorerNavigationBar.vb", 345)
                End Try

                Try
                    RemoveHandler _searchBox.GotFocus, AddressOf OnSearchBoxGotFocus
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(
                        ex, Nothing, "Dispose", "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\FileExplorer\Toolbar\DRAVOLIOFileExplorerNavigationBar.vb", 351)
                End Try
            End If

            ' The base dispose runs on both the disposing and finalizing paths.
            MyBase.Dispose(disposing)
        End Sub

        ' =========================================================
        ' INTERNAL SIZE INTENT SUGAR
        ' =========================================================
        Friend Function WithSize(sizeIntent As ZenleNor.Layout.DRAVOLIOSize) As DRAVOLIOFileExplorerNavigationBar
            ' These helpers apply a size intent and return the same instance, so calls can chain,
            ' for example New DRAVOLIOFileExplorerNavigationBar().WithCompactSize().
            SetSize(sizeIntent)
            Return Me
        End Function

        Friend Function WithDefaultSize() As DRAVOLIOFileExplorerNavigationBar
            ' Each preset helper is WithSize with a fixed DRAVOLIOSize value.
            SetSize(ZenleNor.Layout.DRAVOLIOSize.Default)
            Return Me
        End Function

        Friend Function WithCompactSize() As DRAVOLIOFileExplorerNavigationBar
            SetSize(ZenleNor.Layout.DRAVOLIOSize.Compact)
            Return Me
        End Function

        Friend Function WithLargeSize() As DRAVOLIOFileExplorerNavigationBar
            SetSize(ZenleNor.Layout.DRAVOLIOSize.Large)
            Return Me
        End Function

        Friend Function WithFillWidthSize() As DRAVOLIOFileExplorerNavigationBar
            SetSize(ZenleNor.Layout.DRAVOLIOSize.FillWidth)
            Return Me
        End Function

        Friend Function WithHugContentSize() As DRAVOLIOFileExplorerNavigationBar
            SetSize(ZenleNor.Layout.DRAVOLIOSize.HugContent)
            Return Me
        End Function

    End Class

End Namespace
