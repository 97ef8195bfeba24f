' Builds a file-explorer navigation toolbar on top of DRAVOLIOToolbar, holding back, forward, up,
' refresh, view and close glyph buttons, a path display that fills the free width, and a
' right-aligned search box. Button clicks arrive through the base toolbar's ButtonClicked event
' and are routed by item id to one request event each, while search edits surface as
' SearchTextChanged. Availability flags set by the owner are combined with the toolbar's own
' Enabled state in SyncChildEnabledState, which the constructor, the Can* and ShowCloseButton
' setters and the enabled-change override all call. Keyboard handling steers Tab and typed text
' into the search box. Two small event-args classes carry a view-mode anchor rectangle and a
' file-system entry.
Imports System.Windows.Forms
Imports SkiaSharp
Imports JalriRex.Architecture
Imports JalriRex.Controls
Imports JalriRex.Diagnostics
Imports JalriRex.GDI
Imports JalriRex.Icons
Imports JalriRex.Theming

Namespace JalriRex.Components
    Friend NotInheritable Class DRAVOLIOFileExplorerNavigationBar
        Inherits DRAVOLIOToolbar

        ''' <summary>
        ''' Resolved once per type when the class is first used and shared by every instance; an
        ''' exception here surfaces as a type initialization failure rather than from a constructor
        ''' call.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
        DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFileExplorerNavigationBar))

        Private ReadOnly _btnBack As GlyphButton
        Private ReadOnly _btnForward As GlyphButton
        Private ReadOnly _btnUp As GlyphButton
        Private ReadOnly _btnRefresh As GlyphButton
        Private ReadOnly _searchBox As DRAVOLIOSearchTextBox
        Private ReadOnly _btnView As GlyphButton
        Private ReadOnly _btnClose As GlyphButton
        Private ReadOnly _pathBox As DRAVOLIOPathDisplayBox

        ''' <summary>
        ''' Navigation availability flags pushed in by the owner; they gate only the EnabledEx state
        ''' of their buttons, never the toolbar as a whole.
        ''' </summary>
        Private _canGoBack As Boolean
        Private _canGoForward As Boolean
        Private _canGoUp As Boolean
        ''' <summary>
        ''' Refresh starts available while Back, Forward and Up start unavailable until the owner
        ''' sets their flags.
        ''' </summary>
        Private _canRefresh As Boolean = True
        Private _showCloseButton As Boolean

        Friend Event ViewRequested As EventHandler
        Friend Event BackRequested As EventHandler
        Friend Event ForwardRequested As EventHandler
        Friend Event UpRequested As EventHandler
        Friend Event RefreshRequested As EventHandler
        Friend Event SearchTextChanged As EventHandler
        Friend Event CloseRequested As EventHandler

        Friend Sub New()
            HorizontalPaddingDip = 10.0F
            VerticalInsetDip = 3.0F
            GapDip = 6.0F
            ItemHeightDip = 28.0F

            ' The string ids given here ("Back", "Forward", "Up", "Refresh", "View", "Close") must
            ' match the Case labels in OnToolbarButtonClicked, or clicks on that button are
            ' silently ignored.
            _btnBack = AddIconButtonInternal(
            "Back",
            DRAVOLIOIconKind.Back,
            0.0F,
            DRAVOLIOToolbarItemAlignment.Left,
            DRAVOLIOIconStyle.Outline)

            _btnForward = AddIconButtonInternal(
            "Forward",
            DRAVOLIOIconKind.Forward,
            0.0F,
            DRAVOLIOToolbarItemAlignment.Left,
            DRAVOLIOIconStyle.Outline)

            _btnUp = AddIconButtonInternal(
            "Up",
            DRAVOLIOIconKind.Up,
            0.0F,
            DRAVOLIOToolbarItemAlignment.Left,
            DRAVOLIOIconStyle.Outline)

            _btnRefresh = AddIconButtonInternal(
            "Refresh",
            DRAVOLIOIconKind.Refresh,
            0.0F,
            DRAVOLIOToolbarItemAlignment.Left,
            DRAVOLIOIconStyle.Outline)

            _btnView = AddIconButtonInternal(
            "View",
            DRAVOLIOIconKind.DetailsView,
            0.0F,
            DRAVOLIOToolbarItemAlignment.Left,
            DRAVOLIOIconStyle.Outline)

            _btnClose = AddIconButtonInternal(
            "Close",
            DRAVOLIOIconKind.Clear,
            0.0F,
            DRAVOLIOToolbarItemAlignment.Left,
            DRAVOLIOIconStyle.Outline)
            ' Hidden from the start to match the False default of _showCloseButton; only the
            ' ShowCloseButton setter shows it again.
            _btnClose.Visible = False

            AddSpacer("NavigationToPathGap", 10.0F, DRAVOLIOToolbarItemAlignment.Left)

            _pathBox = New DRAVOLIOPathDisplayBox() With {
                .Name = "ExplorerPathBox"
            }

            ' Fill sizing lets the path box take whatever width remains between the left-aligned
            ' buttons and the fixed-width search box on the right.
            AddControl(
            "Path",
            _pathBox,
            0.0F,
            DRAVOLIOToolbarItemSizing.Fill,
            DRAVOLIOToolbarItemAlignment.Left,
            160.0F,
            0.0F)

            _searchBox = AddSearchBox(
            "Search",
            "Search in current folder...",
            220.0F,
            DRAVOLIOToolbarItemSizing.Fixed,
            DRAVOLIOToolbarItemAlignment.Right,
            120.0F,
            0.0F)

            ' All three subscriptions are removed again in Dispose.
            AddHandler ButtonClicked, AddressOf OnToolbarButtonClicked
            AddHandler _searchBox.TextChanged, AddressOf OnSearchBoxTextChanged
            AddHandler _searchBox.GotFocus, AddressOf OnSearchBoxGotFocus

            ' Runs last so the initial flag values (Back, Forward, Up unavailable; Refresh
            ' available) are applied to the freshly created buttons.
            SyncChildEnabledState()
        End Sub

        Friend Property PathText As String
            Get
                Return _pathBox.Text
            End Get
            Set(value As String)
                ' Null is stored as an empty string so the getter never returns Nothing.
                _pathBox.Text = If(value, String.Empty)
            End Set
        End Property

        Friend ReadOnly Property PathControl As DRAVOLIOPathDisplayBox
            Get
                Return _pathBox
            End Get
        End Property

        Friend ReadOnly Property SearchControl As DRAVOLIOSearchTextBox
            Get
                Return _searchBox
            End Get
        End Property

        Friend Property ShowCloseButton As Boolean
            Get
                Return _showCloseButton
            End Get
            Set(value As Boolean)
                ' Acts only on a real change, so repeated assignments of the same value cost no
                ' resync or repaint.
                If _showCloseButton <> value Then
                    _showCloseButton = value

                    If Not _btnClose Is Nothing Then
                        _btnClose.Visible = value
                    End If

                    ' The repaint is needed here because toggling visibility changes what the
                    ' toolbar draws, which the Can* setters do not.
                    SyncChildEnabledState()
                    InvalidateVisual()
                End If
            End Set
        End Property

        Friend Property CanGoBack As Boolean
            Get
                Return _canGoBack
            End Get
            Set(value As Boolean)
                ' Same change-only pattern as the other availability setters; each resyncs all
                ' child states, not just its own button.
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
                Dim normalized As String = If(value, String.Empty)
                ' Ordinal comparison after null normalization means assigning Nothing while the
                ' box already holds "" does not reassign the text, so the search box's change
                ' handling is not triggered again.
                If Not String.Equals(_searchBox.Text, normalized, StringComparison.Ordinal) Then
                    _searchBox.Text = normalized
                End If
            End Set
        End Property

        Friend Property SearchPlaceholder As String
            Get
                Return _searchBox.Placeholder
            End Get
            Set(value As String)
                _searchBox.Placeholder = If(value, String.Empty)
            End Set
        End Property

        ''' <summary>
        ''' Reports the View button's logical bounds, for example to anchor a popup. bounds is reset
        ''' first so callers never see a stale value on failure; a hidden button or a degenerate
        ''' rectangle such as 1 by 28 (width not above 1) returns False.
        ''' </summary>
        Friend Function TryGetViewButtonBoundsLogical(ByRef bounds As SKRect) As Boolean
            bounds = SKRect.Empty

            If _btnView Is Nothing OrElse Not _btnView.Visible Then
                Return False
            End If

            Dim candidate As SKRect = _btnView.BoundsLogical
            If candidate.IsEmpty OrElse candidate.Width <= 1.0F OrElse candidate.Height <= 1.0F Then
                Return False
            End If

            bounds = candidate
            Return True
        End Function

        Friend ReadOnly Property ViewButtonInternal As GlyphButton
            Get
                Return _btnView
            End Get
        End Property

        ''' <summary>
        ''' Opting in to keyboard focus lets the toolbar receive the key and text input handled
        ''' below.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Null context or a disabled toolbar leaves the key unhandled. Tab is always consumed and
        ''' moves focus to the search box; Enter is swallowed only while the search box has focus,
        ''' so it never reaches base handling there; every other key goes to the base toolbar.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As ThemeContext, keyCode As Keys) As Boolean
            If ctx Is Nothing OrElse Not Enabled Then Return False

            Select Case keyCode
                Case Keys.Tab
                    RequestFocus(_searchBox)
                    Return True
                Case Keys.Enter
                    If _searchBox.HasKeyboardFocus Then
                        Return True
                    End If
            End Select

            Return MyBase.OnKeyDown(ctx, keyCode)
        End Function

        ''' <summary>
        ''' Any non-empty typed text pulls focus into the search box, but False is returned so the
        ''' input is not treated as consumed here.
        ''' </summary>
        Protected Overrides Function OnTextInput(ctx As ThemeContext, text As String) As Boolean
            If ctx Is Nothing Then Return False
            If String.IsNullOrEmpty(text) Then Return False

            RequestFocus(_searchBox)
            Return False
        End Function

        ''' <summary>
        ''' Base handling runs first so Enabled already holds its new value when the children are
        ''' resynchronized.
        ''' </summary>
        Protected Overrides Sub OnEnabledChanged()
            MyBase.OnEnabledChanged()
            SyncChildEnabledState()
        End Sub

        ''' <summary>
        ''' Two layers are kept: Enabled follows the toolbar alone, while EnabledEx also includes
        ''' the availability flag. For example, with the toolbar enabled and _canGoBack False, Back
        ''' gets Enabled True and EnabledEx False. View has no flag, and Close instead folds
        ''' _showCloseButton into both layers.
        ''' </summary>
        Private Sub SyncChildEnabledState()
            Dim parentEnabled As Boolean = Enabled

            _btnBack.Enabled = parentEnabled
            _btnForward.Enabled = parentEnabled
            _btnUp.Enabled = parentEnabled
            _btnRefresh.Enabled = parentEnabled
            _btnView.Enabled = parentEnabled
            _searchBox.Enabled = parentEnabled

            _btnBack.EnabledEx = parentEnabled AndAlso _canGoBack
            _btnForward.EnabledEx = parentEnabled AndAlso _canGoForward
            _btnUp.EnabledEx = parentEnabled AndAlso _canGoUp
            _btnRefresh.EnabledEx = parentEnabled AndAlso _canRefresh
            _btnView.EnabledEx = parentEnabled

            If Not _btnClose Is Nothing Then
                _btnClose.Enabled = parentEnabled AndAlso _showCloseButton
                _btnClose.EnabledEx = parentEnabled AndAlso _showCloseButton
            End If
        End Sub

        ''' <summary>
        ''' Null args and unknown ids fall through without raising anything; each matched id raises
        ''' exactly one request event with empty args.
        ''' </summary>
        Private Sub OnToolbarButtonClicked(sender As Object, e As DRAVOLIOToolbarButtonClickedEventArgs)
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

                Case "Close"
                    RaiseEvent CloseRequested(Me, EventArgs.Empty)
            End Select
        End Sub

        ''' <summary>
        ''' Re-raised with the toolbar as sender and empty args, so subscribers read the new value
        ''' through SearchText.
        ''' </summary>
        Private Sub OnSearchBoxTextChanged(sender As Object, e As EventArgs)
            RaiseEvent SearchTextChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Focus the search box receives directly is also passed through RequestFocus, keeping it
        ''' consistent with the Tab and text-input paths.
        ''' </summary>
        Private Sub OnSearchBoxGotFocus(sender As Object, e As EventArgs)
            RequestFocus(_searchBox)
        End Sub

        ''' <summary>
        ''' Each RemoveHandler is guarded separately so a failure in one is swallowed without
        ''' skipping the others or the base Dispose, which always runs.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                Try
                    RemoveHandler ButtonClicked, AddressOf OnToolbarButtonClicked
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
                Try
                    RemoveHandler _searchBox.TextChanged, AddressOf OnSearchBoxTextChanged
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
                Try
                    RemoveHandler _searchBox.GotFocus, AddressOf OnSearchBoxGotFocus
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.Swallow(ex)
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>
    ''' Carries the anchor rectangle in pixels and the current list view mode for a view-mode
    ''' request; Handled is the only mutable member, left for subscribers to set.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFileExplorerViewModeRequestedEventArgs
        Inherits EventArgs

        Friend Sub New(anchorRectPx As SKRect, currentViewMode As DRAVOLIOListViewMode)
            Me.AnchorRectPx = anchorRectPx
            Me.CurrentViewMode = currentViewMode
        End Sub

        Friend ReadOnly Property AnchorRectPx As SKRect
        Friend ReadOnly Property CurrentViewMode As DRAVOLIOListViewMode
        Friend Property Handled As Boolean
    End Class

    ''' <summary>
    ''' Wraps a single file-system entry; the constructor rejects Nothing with
    ''' ArgumentNullException, so Entry is never null once constructed.
    ''' </summary>
    Friend NotInheritable Class FileSystemEntryEventArgs
        Inherits EventArgs

        Friend ReadOnly Property Entry As FileSystem.FileSystemEntry

        Friend Sub New(entry As FileSystem.FileSystemEntry)
            If entry Is Nothing Then Throw New ArgumentNullException(NameOf(entry))
            Me.Entry = entry
        End Sub
    End Class

End Namespace
