' A compact toolbar for the file picker, with a path display on the left and Back, Forward, Up and
' Refresh icon buttons on the right. Clicks arrive through the base toolbar's ButtonClicked event
' and are matched by the string ids given when the buttons were added. They are then re-raised as
' four request events without arguments; the bar itself performs no navigation. Four Can flags
' hold which actions the owner allows. Every change to a flag or to the toolbar's Enabled state
' runs SyncChildEnabledState, which recomputes all children from both, and shadowed fluent size
' methods let callers chain calls while staying on this type.
Imports ZenleNor.Architecture
Imports ZenleNor.Layout
Imports ZenleNor.Controls
Imports ZenleNor.Icons

Namespace ZenleNor.Components

    ''' <summary>
    ''' Barra di navigazione interna del DRAVOLIO File Picker.
    ''' 
    ''' È un building block puramente interno:
    ''' - vive dentro DRAVOLIOToolbar
    ''' - usa già Back, Forward, Up, Refresh e Path display
    ''' - non espone direttamente eventi di navigazione filesystem
    ''' - si limita a notificare i nested click in forma normalizzata
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFilePickerNavigationBar
        Inherits DRAVOLIOToolbar

        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFilePickerNavigationBar))

        ''' <summary>
        ''' These children are created once in the constructor and never replaced.
        ''' </summary>
        Private ReadOnly _btnBack As GlyphButton
        Private ReadOnly _btnForward As GlyphButton
        Private ReadOnly _btnUp As GlyphButton
        Private ReadOnly _btnRefresh As GlyphButton
        Private ReadOnly _pathBox As DRAVOLIOPathDisplayBox

        ''' <summary>
        ''' Back, Forward and Up start False until the owner sets the matching property.
        ''' </summary>
        Private _canGoBack As Boolean
        Private _canGoForward As Boolean
        Private _canGoUp As Boolean
        Private _canRefresh As Boolean

        Friend Event BackRequested As EventHandler
        Friend Event ForwardRequested As EventHandler
        Friend Event UpRequested As EventHandler
        Friend Event RefreshRequested As EventHandler

        Friend Sub New()
            ' This must be set before the SyncChildEnabledState call at the end of the
            ' constructor, so the refresh button starts available while the other three do not.
            _canRefresh = True

            ' Stile toolbar volutamente compatto per il picker
            HorizontalPaddingDip = ZenleNor.Values.FilePickerTokens.NavigationToolbarHorizontalPadding
            VerticalInsetDip = ZenleNor.Values.FilePickerTokens.NavigationToolbarVerticalInset
            GapDip = ZenleNor.Values.FilePickerTokens.NavigationToolbarGap
            ItemHeightDip = ZenleNor.Values.FilePickerTokens.NavigationToolbarItemHeight

            _pathBox = New DRAVOLIOPathDisplayBox() With {
                .Name = "FilePickerPathBox"
            }
            ' The path box is Left-aligned with Fill sizing, while every icon button below is
            ' Right-aligned.
            Call AddControl("Path", _pathBox, 0, DRAVOLIOToolbarItemSizing.Fill, DRAVOLIOToolbarItemAlignment.Left, ZenleNor.Values.FilePickerTokens.NavigationPathMinWidth, 0)

            ' The id strings given here are the keys OnToolbarButtonClicked matches. Renaming one
            ' without changing its Case silently stops that button's event.
            _btnBack = AddIconButtonInternal("Back", DRAVOLIOIconKind.Back, 0, DRAVOLIOToolbarItemAlignment.Right, DRAVOLIOIconStyle.Outline)
            _btnForward = AddIconButtonInternal("Forward", DRAVOLIOIconKind.Forward, 0, DRAVOLIOToolbarItemAlignment.Right, DRAVOLIOIconStyle.Outline)
            _btnUp = AddIconButtonInternal("Up", DRAVOLIOIconKind.Up, 0, DRAVOLIOToolbarItemAlignment.Right, DRAVOLIOIconStyle.Outline)
            _btnRefresh = AddIconButtonInternal("Refresh", DRAVOLIOIconKind.Refresh, 0, DRAVOLIOToolbarItemAlignment.Right, DRAVOLIOIconStyle.Outline)

            ' The handler is attached only after all four buttons exist, and Dispose detaches it.
            AddHandler ButtonClicked, AddressOf OnToolbarButtonClicked

            ' This applies the initial flags once every child exists.
            SyncChildEnabledState()
        End Sub

        Friend Property PathText As String
            Get
                Return _pathBox.Text
            End Get
            Set(value As String)
                ' Nothing is stored as an empty string, so this setter never hands Nothing to the
                ' path box.
                _pathBox.Text = If(value, String.Empty)
            End Set
        End Property

        Friend ReadOnly Property PathControl As DRAVOLIOPathDisplayBox
            Get
                Return _pathBox
            End Get
        End Property

        Friend Property CanGoBack As Boolean
            Get
                Return _canGoBack
            End Get
            Set(value As Boolean)
                ' An unchanged value returns early and skips the resync; the other three setters
                ' follow the same pattern.
                If _canGoBack = value Then Return
                _canGoBack = value
                SyncChildEnabledState()
            End Set
        End Property

        Friend Property CanGoForward As Boolean
            Get
                Return _canGoForward
            End Get
            Set(value As Boolean)
                If _canGoForward = value Then Return
                _canGoForward = value
                SyncChildEnabledState()
            End Set
        End Property

        Friend Property CanGoUp As Boolean
            Get
                Return _canGoUp
            End Get
            Set(value As Boolean)
                If _canGoUp = value Then Return
                _canGoUp = value
                SyncChildEnabledState()
            End Set
        End Property

        Friend Property CanRefresh As Boolean
            Get
                Return _canRefresh
            End Get
            Set(value As Boolean)
                If _canRefresh = value Then Return
                _canRefresh = value
                SyncChildEnabledState()
            End Set
        End Property

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' The base runs first, then the children follow the new Enabled value.
        ''' </summary>
        Protected Overrides Sub OnEnabledChanged()
            MyBase.OnEnabledChanged()
            SyncChildEnabledState()
        End Sub

        Private Sub SyncChildEnabledState()
            ' Enabled is read once so every child sees the same value in this pass.
            Dim toolbarEnabled As Boolean = Enabled

            ' Each button's Enabled follows the toolbar alone, while its EnabledEx also requires
            ' the matching flag. For example, an enabled toolbar with CanGoUp False leaves Up's
            ' Enabled True but its EnabledEx False.
            _btnBack.Enabled = toolbarEnabled
            _btnForward.Enabled = toolbarEnabled
            _btnUp.Enabled = toolbarEnabled
            _btnRefresh.Enabled = toolbarEnabled

            _btnBack.EnabledEx = toolbarEnabled AndAlso _canGoBack
            _btnForward.EnabledEx = toolbarEnabled AndAlso _canGoForward
            _btnUp.EnabledEx = toolbarEnabled AndAlso _canGoUp
            _btnRefresh.EnabledEx = toolbarEnabled AndAlso _canRefresh

            ' The path box has no flag and follows the toolbar only.
            _pathBox.Enabled = toolbarEnabled
        End Sub

        Private Sub OnToolbarButtonClicked(sender As Object, e As DRAVOLIOToolbarButtonClickedEventArgs)
            ' Null arguments are ignored, and ids other than the four fall through without raising
            ' any event.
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
            End Select
        End Sub

        ''' <summary>
        ''' The handler is detached only on an explicit dispose. A failure there goes to the
        ''' silencer, so MyBase.Dispose still runs in every case.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                Try
                    RemoveHandler ButtonClicked, AddressOf OnToolbarButtonClicked
                Catch ex As Exception
                    ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowDisposeCleanup(ex)
                End Try
            End If

            MyBase.Dispose(disposing)
        End Sub

#Region "Fluent API"

        ''' <summary>
        ''' The Shadows members return this type for chaining. A call through a DRAVOLIOToolbar reference
        ''' runs the base member instead.
        ''' </summary>
        Friend Shadows Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOFilePickerNavigationBar
            MyBase.SetSize(sizeIntent)
            Return Me
        End Function

        Friend Shadows Function WithDefaultSize() As DRAVOLIOFilePickerNavigationBar
            ' Each preset variant is a shorthand for WithSize with a fixed DRAVOLIOSize value.
            MyBase.SetSize(DRAVOLIOSize.Default)
            Return Me
        End Function

        Friend Shadows Function WithCompactSize() As DRAVOLIOFilePickerNavigationBar
            MyBase.SetSize(DRAVOLIOSize.Compact)
            Return Me
        End Function

        Friend Shadows Function WithLargeSize() As DRAVOLIOFilePickerNavigationBar
            MyBase.SetSize(DRAVOLIOSize.Large)
            Return Me
        End Function

        Friend Shadows Function WithFillWidthSize() As DRAVOLIOFilePickerNavigationBar
            MyBase.SetSize(DRAVOLIOSize.FillWidth)
            Return Me
        End Function

        Friend Shadows Function WithHugContentSize() As DRAVOLIOFilePickerNavigationBar
            MyBase.SetSize(DRAVOLIOSize.HugContent)
            Return Me
        End Function

#End Region

    End Class

End Namespace
