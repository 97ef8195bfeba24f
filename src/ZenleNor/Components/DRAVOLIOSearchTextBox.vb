' A Skia-drawn search input that normalizes typed and assigned text, draws a search icon on the
' left, and maps Enter, Escape and Down/F4 to commit, close and open suggestions. An advanced
' state object holds suggestions, recent searches and filter tokens, and produces the effective
' search text. That text is pushed to an optionally bound data grid on every text change, token
' change and commit. Suggestions open through a DropDownService whose delegates resolve the float
' runtime at call time from services given to BindControlRuntimeServices. Until those services are
' bound, no popup can open.
Imports System.Windows.Forms
Imports ZenleNor.Architecture
Imports ZenleNor.Components.Governance
Imports ZenleNor.Components.ListPopup
Imports ZenleNor.Controls
Imports ZenleNor.DataBinding
Imports ZenleNor.FloatRuntime
Imports ZenleNor.General
Imports ZenleNor.Icons
Imports ZenleNor.Layout
Imports ZenleNor.SearchBoxSystem
Imports ZenleNor.TextInput
Imports SkiaSharp

Namespace ZenleNor.Components

    ''' <summary>
    ''' Official component-level Search TextBox wrapper.
    ''' Search controls keep their own presentation and search interaction policy: clear action, leading search icon,
    ''' advanced suggestions, filter tokens, and DataGrid search/filter composition live in this top-level component.
    ''' It reuses DRAVOLIO input theme and float/popup runtime without downgrading to a generic input host.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOSearchTextBox
        Inherits DRAVOLIOInputBoxSkiaBase
        Implements IMASControlRuntimeServicesConsumer

        ''' <summary>
        ''' This is resolved once for the type, when the class is first initialized. Any exception
        ''' from the resolver therefore surfaces on first use of the class rather than in a
        ''' constructor.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOSearchTextBox))

        ''' <summary>
        ''' The placeholder is set before the advanced setup runs. The setup attaches the
        ''' TextChanged handler, so only text set after this point triggers grid filtering and
        ''' suggestions.
        ''' </summary>
        Public Sub New()
            Placeholder = DRAVOLIOSearchTextBoxPolicy.ResolveDefaultPlaceholder()
            InitializeAdvancedSearchBox()
        End Sub

        ''' <summary>
        ''' Me.New runs first, so the TextChanged handler is already attached when Text is assigned.
        ''' Normalizing twice, as Create does, gives the same result as normalizing once.
        ''' </summary>
        Public Sub New(text As String)
            Me.New()
            Me.Text = DRAVOLIOSearchTextBoxPolicy.NormalizeSearchText(text)
        End Sub

        Friend Shared Function [Default]() As DRAVOLIOSearchTextBox
            Return New DRAVOLIOSearchTextBox()
        End Function

        Public Shared Function Create(Optional text As String = Nothing) As DRAVOLIOSearchTextBox
            Return New DRAVOLIOSearchTextBox(DRAVOLIOSearchTextBoxPolicy.NormalizeSearchText(text))
        End Function

        ''' <summary>
        ''' Width and height are turned into right and bottom edges. For example, (10, 20, 100, 30)
        ''' becomes the rect left 10, top 20, right 110, bottom 50.
        ''' </summary>
        Friend Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            SetLocalLayoutBoundsInternal(New SKRect(x, y, x + width, y + height))
        End Sub

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOSearchTextBox
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Public Function WithText(value As String) As DRAVOLIOSearchTextBox
            Text = DRAVOLIOSearchTextBoxPolicy.NormalizeSearchText(value)
            Return Me
        End Function

        Public Function WithPlaceholder(value As String) As DRAVOLIOSearchTextBox
            Placeholder = DRAVOLIOSearchTextBoxPolicy.NormalizePlaceholder(value)
            Return Me
        End Function

        Public Function WithMaxLength(value As Integer) As DRAVOLIOSearchTextBox
            MaxLength = DRAVOLIOSearchTextBoxPolicy.NormalizeMaxLength(value)
            Return Me
        End Function

        Public Function AsReadOnly() As DRAVOLIOSearchTextBox
            [ReadOnly] = True
            Return Me
        End Function

        Public Function AsEditable() As DRAVOLIOSearchTextBox
            [ReadOnly] = False
            Return Me
        End Function

        Public Function WithValidation(
            state As DRAVOLIOTextValidationState,
            Optional message As String = Nothing) As DRAVOLIOSearchTextBox
            SetValidation(state, message)
            Return Me
        End Function

        Public Function WithoutValidation() As DRAVOLIOSearchTextBox
            ClearValidation()
            Return Me
        End Function

        Public Function ShowValidation(value As Boolean) As DRAVOLIOSearchTextBox
            ShowValidationIndicator = value
            Return Me
        End Function

        ''' <summary>
        ''' The handler receives the current Text rather than the event arguments. Each call adds a
        ''' separate subscription, and because the lambda is not kept, it cannot be detached through
        ''' this class.
        ''' </summary>
        Friend Function OnTextChanged(handler As Action(Of String)) As DRAVOLIOSearchTextBox
            If handler Is Nothing Then Throw New ArgumentNullException(NameOf(handler))
            AddHandler TextChanged, Sub(sender, e) handler(Me.Text)
            Return Me
        End Function

        Friend Function OnSearchChanged(handler As Action(Of String)) As DRAVOLIOSearchTextBox
            Return OnTextChanged(handler)
        End Function

        Public Function FocusInput() As DRAVOLIOSearchTextBox
            FocusText()
            Return Me
        End Function

        Public Function SelectTextAll() As DRAVOLIOSearchTextBox
            [SelectAll]()
            Return Me
        End Function

        ''' <summary>
        ''' If clearing raises TextChanged while the box has focus, the handler may reopen
        ''' suggestions. Closing afterwards leaves the popup shut.
        ''' </summary>
        Public Function ClearSearch() As DRAVOLIOSearchTextBox
            [Clear]()
            CloseAdvancedSuggestionPopup()
            Return Me
        End Function

        Protected Overrides ReadOnly Property HasLeftIcon As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides ReadOnly Property RightReservedWidthDip As Single
            Get
                Return 0.0F
            End Get
        End Property

        Protected Overrides ReadOnly Property InteractionKindValue As Integer
            Get
                Return 16
            End Get
        End Property

        ''' <summary>
        ''' Drawing is skipped when there is no canvas, the rect is 1 px or smaller, or no input
        ''' theme is available. The icon uses the placeholder color at alpha 210 when enabled and
        ''' the disabled color at alpha 180 otherwise. It is drawn in the rect scaled by 1.28 around
        ''' its centre, so a 14×14 slot becomes about 17.9×17.9 with the same midpoint.
        ''' </summary>
        Protected Overrides Sub DrawLeftIcon(canvas As SKCanvas, iconRect As SKRect, dpi As Single)
            If canvas Is Nothing Then Return
            If iconRect.Width <= 1.0F OrElse iconRect.Height <= 1.0F Then Return
            Dim ctx = TryGetContext()
            If ctx Is Nothing OrElse ctx.InputTheme Is Nothing Then Return
            Dim iconColor = If(Enabled,
                            ctx.InputTheme.Text.Placeholder.WithAlpha(210I),
                            ctx.InputTheme.Text.Disabled.WithAlpha(180I))
            DRAVOLIOIconPainter.Draw(
                New DRAVOLIOIconDrawContext(canvas, GrowCentered(iconRect, 1.28F), PixelSnap.SafeDpi(dpi), iconColor, DRAVOLIOIconStyle.Outline, Nothing),
                DRAVOLIOIconKind.Search)
        End Sub

        ''' <summary>
        ''' For a left click, focus is requested before the base handles the press. Suggestions are
        ''' shown after the base has run, whether or not the base reported the click as handled.
        ''' </summary>
        Protected Overrides Function OnMouseDown(ctx As ZenleNor.Theming.JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button = CInt(MouseButtons.Left) Then
                RequestFocus()
            End If
            Dim handled = MyBase.OnMouseDown(ctx, ptPx, button)
            If button = CInt(MouseButtons.Left) Then
                ShowAdvancedSuggestions(ctx)
            End If
            Return handled
        End Function

        ''' <summary>
        ''' Focus is requested on every key. Enter, Escape, Down and F4 are consumed here and never
        ''' reach the base, so the base cannot act on them. Every other key falls through to the
        ''' base handler.
        ''' </summary>
        Protected Overrides Function OnKeyDown(ctx As ZenleNor.Theming.JalriRexContext, keyCode As Keys) As Boolean
            RequestFocus()
            If DRAVOLIOSearchTextBoxPolicy.ShouldCommitFromKey(keyCode) Then
                CommitSearch()
                Return True
            End If
            If DRAVOLIOSearchTextBoxPolicy.ShouldCloseSuggestionsFromKey(keyCode) Then
                CloseAdvancedSuggestionPopup()
                Return True
            End If
            If DRAVOLIOSearchTextBoxPolicy.ShouldOpenSuggestionsFromKey(keyCode) Then
                ShowAdvancedSuggestions(ctx)
                Return True
            End If
            Return MyBase.OnKeyDown(ctx, keyCode)
        End Function

        Protected Overrides Function OnKeyUp(ctx As ZenleNor.Theming.JalriRexContext, keyCode As Keys) As Boolean
            RequestFocus()
            Return MyBase.OnKeyUp(ctx, keyCode)
        End Function

        Protected Overrides Function OnTextInput(ctx As ZenleNor.Theming.JalriRexContext, text As String) As Boolean
            RequestFocus()
            Return MyBase.OnTextInput(ctx, text)
        End Function

        ''' <summary>
        ''' Incoming text goes through the same normalization as Text, so multi-line input such as
        ''' "a" &amp; vbLf &amp; "b" arrives as "a b".
        ''' </summary>
        Protected Overrides Function FilterIncomingText(value As String) As String
            Return DRAVOLIOSearchTextBoxPolicy.NormalizeSearchText(value)
        End Function

        Friend Function CreateSearchTextBoxReadinessManifest() As DRAVOLIOSearchTextBoxReadinessManifest
            Return DRAVOLIOSearchTextBoxReadinessManifest.CreateCurrent()
        End Function

        ''' <summary>
        ''' A zero or negative scale is treated as 1. The result keeps the source midpoint and
        ''' scales only width and height.
        ''' </summary>
        Private Shared Function GrowCentered(r As SKRect, scale As Single) As SKRect
            If scale <= 0.0F Then scale = 1.0F
            Dim w = r.Width * scale
            Dim h = r.Height * scale
            Return New SKRect(r.MidX - (w / 2.0F), r.MidY - (h / 2.0F), r.MidX + (w / 2.0F), r.MidY + (h / 2.0F))
        End Function

#Region "Tier 1 fluent configuration"

        Public Overloads Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOSearchTextBox
            SetSize(sizeIntent)
            Return Me
        End Function

#End Region

#Region "Tier 2 advanced search and DataGrid composition"

        ''' <summary>
        ''' This object is owned by the instance and is the single source for suggestions, recent
        ''' searches, filter tokens and the effective text.
        ''' </summary>
        Private ReadOnly _advancedSearchState As New DRAVOLIOSearchBoxAdvancedState()
        Private _advancedDropDownService As DropDownService
        Private _advancedRuntimeServices As DRAVOLIOControlRuntimeServices
        Private _advancedBoundDataGrid As DRAVOLIODataGrid
        ''' <summary>
        ''' The flag is kept in sync by the float content's open and close callbacks, by a
        ''' successful ShowOwned, and by every close path.
        ''' </summary>
        Private _advancedSuggestionPopupOpen As Boolean
        ''' <summary>
        ''' This holds the DPI from the last show. The service's show delegate carries no DPI, so
        ''' ShowAdvancedSuggestionFloat reads this value to rebuild the anchor rect.
        ''' </summary>
        Private _advancedSuggestionPopupDpi As Single = 1.0F

        Public Event SearchCommitted As EventHandler

        ''' <summary>
        ''' The value is stored and validated, if at all, by the advanced state. The setter always
        ''' requests a redraw.
        ''' </summary>
        Public Property MaxRecentSearches As Integer
            Get
                Return _advancedSearchState.MaxRecentSearches
            End Get
            Set(value As Integer)
                _advancedSearchState.MaxRecentSearches = value
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property SuggestionCount As Integer
            Get
                Return _advancedSearchState.SuggestionCount
            End Get
        End Property

        Public ReadOnly Property RecentSearchCount As Integer
            Get
                Return _advancedSearchState.RecentSearchCount
            End Get
        End Property

        Public ReadOnly Property FilterTokenCount As Integer
            Get
                Return _advancedSearchState.FilterTokenCount
            End Get
        End Property

        ''' <summary>
        ''' The value is recomputed on every read from the current Text. This is what gets pushed to
        ''' the bound grid and what CommitSearch records.
        ''' </summary>
        Public ReadOnly Property EffectiveSearchText As String
            Get
                Return _advancedSearchState.BuildEffectiveSearchText(Text)
            End Get
        End Property

        ''' <summary>
        ''' SetSuggestions always redraws. The single add and clear methods below redraw only when
        ''' the state reports that something changed.
        ''' </summary>
        Public Function SetSuggestions(values As IEnumerable(Of String)) As DRAVOLIOSearchTextBox
            _advancedSearchState.SetSuggestions(values)
            InvalidateVisual()
            Return Me
        End Function

        Public Function AddSuggestion(value As String) As DRAVOLIOSearchTextBox
            If _advancedSearchState.AddSuggestion(value) Then InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' The popup is closed even when the state reports there was nothing to clear.
        ''' </summary>
        Public Function ClearSuggestions() As DRAVOLIOSearchTextBox
            If _advancedSearchState.ClearSuggestions() Then InvalidateVisual()
            CloseAdvancedSuggestionPopup()
            Return Me
        End Function

        Public Function AddRecentSearch(value As String) As DRAVOLIOSearchTextBox
            If _advancedSearchState.AddRecentSearch(value) Then InvalidateVisual()
            Return Me
        End Function

        Public Function ClearRecentSearches() As DRAVOLIOSearchTextBox
            If _advancedSearchState.ClearRecentSearches() Then InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' The grid filter is reapplied only when the state accepts the token. A rejected token
        ''' leaves both the grid and the display untouched.
        ''' </summary>
        Public Function AddFilterToken(columnKey As String, valueText As String) As DRAVOLIOSearchTextBox
            If _advancedSearchState.AddColumnFilter(columnKey, valueText) Then
                ApplyAdvancedDataGridFilter()
                InvalidateVisual()
            End If
            Return Me
        End Function

        Public Function AddFilterExpression(expressionText As String) As DRAVOLIOSearchTextBox
            If _advancedSearchState.AddFilterExpression(expressionText) Then
                ApplyAdvancedDataGridFilter()
                InvalidateVisual()
            End If
            Return Me
        End Function

        Public Function ClearFilterTokens() As DRAVOLIOSearchTextBox
            If _advancedSearchState.ClearFilterTokens() Then
                ApplyAdvancedDataGridFilter()
                InvalidateVisual()
            End If
            Return Me
        End Function

        ''' <summary>
        ''' The current effective text is pushed to the new grid at once. Passing Nothing acts like
        ''' unbinding.
        ''' </summary>
        Public Function BindToDataGrid(grid As DRAVOLIODataGrid) As DRAVOLIOSearchTextBox
            _advancedBoundDataGrid = grid
            ApplyAdvancedDataGridFilter()
            Return Me
        End Function

        ''' <summary>
        ''' Unbinding only stops future pushes. The grid keeps the last filter text it received.
        ''' </summary>
        Public Function UnbindDataGrid() As DRAVOLIOSearchTextBox
            _advancedBoundDataGrid = Nothing
            Return Me
        End Function

        ''' <summary>
        ''' The effective text is normalized, recorded as a recent search, pushed to the grid, the
        ''' popup is closed, and only then is the event raised. Subscribers therefore see a closed
        ''' popup and an applied filter. The result of AddRecentSearch is ignored, and a redraw
        ''' happens whether or not it was recorded.
        ''' </summary>
        Public Function CommitSearch() As DRAVOLIOSearchTextBox
            Dim effective = DRAVOLIOSearchTextBoxPolicy.NormalizeSearchText(EffectiveSearchText)
            _advancedSearchState.AddRecentSearch(effective)
            ApplyAdvancedDataGridFilter()
            CloseAdvancedSuggestionPopup()
            RaiseSearchCommittedSafe()
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' The list is rebuilt from the current Text with a limit of 20, and an index outside it is
        ''' ignored. Assigning Text raises TextChanged before CommitSearch runs.
        ''' </summary>
        Public Function AcceptSuggestion(index As Integer) As DRAVOLIOSearchTextBox
            Dim items = _advancedSearchState.BuildSuggestionPopupItems(Text, DRAVOLIOSearchTextBoxPolicy.NormalizeSuggestionPopupLimit(20))
            If index < 0 OrElse index >= items.Count Then Return Me
            Text = items(index)
            CommitSearch()
            Return Me
        End Function

        ''' <summary>
        ''' A null name falls back to "SearchText". Values written through the binding are
        ''' normalized before they reach Text.
        ''' </summary>
        Friend Function CreateSearchTextBindingTarget(Optional targetName As String = "SearchText") As DRAVOLIOViewModelBindingTarget
            Return DRAVOLIOViewModelBindingTarget.Text(
                If(targetName, "SearchText"),
                Sub(value) Me.Text = DRAVOLIOSearchTextBoxPolicy.NormalizeSearchText(value),
                Function() Me.Text)
        End Function

        Friend Function CreateAdvancedReadinessManifest() As DRAVOLIOSearchBoxAdvancedReadinessManifest
            Return _advancedSearchState.CreateReadinessManifest(True, True, True)
        End Function

        ''' <summary>
        ''' Each delegate resolves the float runtime when it is called, not here, so services bound
        ''' later still take effect. A missing runtime or handle, or an exception from the runtime,
        ''' is reported as False, which means not open or not closed.
        ''' </summary>
        Private Sub InitializeAdvancedSearchBox()
            _advancedDropDownService = New DropDownService(
                Function(handle As DRAVOLIOFloatHandle)
                    Dim runtime = ResolveAdvancedFloatRuntime()
                    If runtime Is Nothing OrElse handle Is Nothing Then Return False
                    Try
                        Return runtime.IsOpen(handle)
                    Catch ex As Exception
                        ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                            ex,
                            "DRAVOLIOSearchTextBox.Advanced.IsOpen",
                            NameOf(InitializeAdvancedSearchBox))
                        Return False
                    End Try
                End Function,
                Function(handle As DRAVOLIOFloatHandle)
                    Dim runtime = ResolveAdvancedFloatRuntime()
                    If runtime Is Nothing OrElse handle Is Nothing Then Return False
                    Try
                        Return runtime.Close(handle, DRAVOLIOFloatCloseReason.Programmatic)
                    Catch ex As Exception
                        ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                            ex,
                            "DRAVOLIOSearchTextBox.Advanced.Close",
                            NameOf(InitializeAdvancedSearchBox))
                        Return False
                    End Try
                End Function,
                Function(ownerKey As String, content As IMASFloatContent, boundsPx As SKRect) ShowAdvancedSuggestionFloat(ownerKey, content, boundsPx))
            ' The handler is attached once per instance, from the constructor, and stays attached
            ' for the instance's lifetime.
            AddHandler TextChanged, AddressOf OnAdvancedSearchTextChanged
        End Sub

        ''' <summary>
        ''' Binding the same instance again does nothing. Otherwise the popup is closed while the
        ''' old services are still current, because the close delegate looks up the runtime through
        ''' _advancedRuntimeServices. Closing after the swap would ask the new runtime to close the
        ''' old float. Passing Nothing disables suggestions.
        ''' </summary>
        Friend Sub BindControlRuntimeServices(services As DRAVOLIOControlRuntimeServices) Implements IMASControlRuntimeServicesConsumer.BindControlRuntimeServices
            If ReferenceEquals(_advancedRuntimeServices, services) Then Return
            CloseAdvancedSuggestionPopup()
            _advancedRuntimeServices = services
        End Sub

        ''' <summary>
        ''' The grid is refiltered on every change. Suggestions refresh only while the box has
        ''' keyboard focus and a context, so setting Text from code while the box is unfocused does
        ''' not pop anything up.
        ''' </summary>
        Private Sub OnAdvancedSearchTextChanged(sender As Object, e As EventArgs)
            ApplyAdvancedDataGridFilter()
            Dim ctx = TryGetContext()
            If ctx IsNot Nothing AndAlso HasKeyboardFocus Then
                ShowAdvancedSuggestions(ctx)
            End If
        End Sub

        ''' <summary>
        ''' Exceptions from the grid are swallowed, so a failing filter never interrupts typing or
        ''' committing.
        ''' </summary>
        Private Sub ApplyAdvancedDataGridFilter()
            If _advancedBoundDataGrid Is Nothing Then Return
            Try
                _advancedBoundDataGrid.SetFilterText(EffectiveSearchText)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "DRAVOLIOSearchTextBox.Advanced.DataGridFilter",
                    NameOf(ApplyAdvancedDataGridFilter))
            End Try
        End Sub

        ''' <summary>
        ''' A throwing subscriber stops the remaining subscribers of the multicast event. The
        ''' exception is then swallowed and reported as diagnostic only.
        ''' </summary>
        Private Sub RaiseSearchCommittedSafe()
            Try
                RaiseEvent SearchCommitted(Me, EventArgs.Empty)
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIOSearchTextBox.SearchCommitted",
                    ZenleNor.Diagnostics.DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    NameOf(RaiseSearchCommittedSafe))
            End Try
        End Sub

        ''' <summary>
        ''' Showing needs a context, the drop-down service, a resolved float runtime, and the
        ''' control to be enabled and visible. Otherwise nothing happens and an open popup is left
        ''' as it is.
        ''' </summary>
        Private Sub ShowAdvancedSuggestions(ctx As ZenleNor.Theming.JalriRexContext)
            If ctx Is Nothing OrElse _advancedDropDownService Is Nothing OrElse ResolveAdvancedFloatRuntime() Is Nothing Then Return
            If Not Enabled OrElse Not Visible Then Return
            ' At most 8 items are built for the popup. An empty list closes any open popup instead
            ' of showing an empty one.
            Dim items = _advancedSearchState.BuildSuggestionPopupItems(Me.Text, DRAVOLIOSearchTextBoxPolicy.NormalizeSuggestionPopupLimit(8))
            If items.Count = 0 Then
                CloseAdvancedSuggestionPopup()
                Return
            End If
            Dim normalizedDpi = PixelSnap.SafeDpi(ctx.Dpi)
            ' The DPI is saved before anything else so that the show delegate, which the service
            ' calls without a DPI, anchors at the same scale.
            _advancedSuggestionPopupDpi = normalizedDpi
            Dim anchorBoundsPx = ResolveAdvancedAnchorBoundsPx(normalizedDpi)
            ' An anchor of 1 px or smaller, including the Empty rect from
            ' ResolveAdvancedAnchorBoundsPx, aborts the show without closing an existing popup.
            If anchorBoundsPx.Width <= 1.0F OrElse anchorBoundsPx.Height <= 1.0F Then Return
            Dim popupSizePx = CalculateAdvancedPopupSizePx(anchorBoundsPx, items.Count, normalizedDpi)
            ' The value 4 is scaled by DPI before it is passed. The surface size is supplied
            ' lazily, so the fallback size is computed only if the position policy asks for it.
            Dim boundsPx = DropDownPositionPolicy.Calculate(
                anchorBoundsPx,
                popupSizePx,
                normalizedDpi,
                4.0F * normalizedDpi,
                Function() ResolveAdvancedSurfaceSizePx(anchorBoundsPx))
            Dim content As IMASFloatContent = New DRAVOLIODropDownListFloatContent(
                items,
                -1,
                Sub(index, value)
                    If index >= 0 Then
                        Me.Text = DRAVOLIOSearchTextBoxPolicy.NormalizeSearchText(value)
                        CommitSearch()
                    End If
                End Sub,
                Sub()
                    _advancedSuggestionPopupOpen = True
                    InvalidateVisual()
                End Sub,
                Sub()
                    _advancedSuggestionPopupOpen = False
                    InvalidateVisual()
                End Sub,
                Function(contract, width, height, popupDpi, totalItems) ListPopupLayout.Build(contract, width, height, popupDpi, totalItems),
                ctx,
                Function() If(Host Is Nothing, Nothing, Host.TryGetContext()))
            ' The open flag is set only after ShowOwned returns. Any failure is swallowed and
            ' leaves the flag false.
            Try
                _advancedDropDownService.ShowOwned(Me, content, boundsPx)
                _advancedSuggestionPopupOpen = True
            Catch ex As Exception
                ZenleNor.Diagnostics.DRAVOLIOExceptionSilencer.SwallowInputBoundary(
                    ex,
                    "DRAVOLIOSearchTextBox.Advanced.ShowSuggestions",
                    NameOf(ShowAdvancedSuggestions))
                _advancedSuggestionPopupOpen = False
            End Try
        End Sub

        ''' <summary>
        ''' The flag is cleared before closing, so it reads false even when no service exists.
        ''' CloseIfOwnedBy is called with this control as the owner.
        ''' </summary>
        Private Sub CloseAdvancedSuggestionPopup()
            _advancedSuggestionPopupOpen = False
            If _advancedDropDownService IsNot Nothing Then
                _advancedDropDownService.CloseIfOwnedBy(Me)
            End If
        End Sub

        Private Function ShowAdvancedSuggestionFloat(ownerKey As String, content As IMASFloatContent, boundsPx As SKRect) As DRAVOLIOFloatHandle
            Dim runtime = ResolveAdvancedFloatRuntime()
            ' Nothing is returned when no runtime is bound or no content is given.
            If runtime Is Nothing OrElse content Is Nothing Then Return Nothing
            ownerKey = DRAVOLIOSearchTextBoxPolicy.ResolveSuggestionOwnerKey(ownerKey)
            ' The available area runs from the origin to the popup's far corner. For example,
            ' bounds (100, 200, 320, 430) give (0, 0, 320, 430). When Left or Top is negative,
            ' Width or Height is used instead, whichever is larger.
            Dim request = New DRAVOLIOFloatRequest With {
                .FloatKey = "DRAVOLIO.DropDownList",
                .OwnerKey = ownerKey,
                .Content = content,
                .RequestedSlot = DRAVOLIOFloatSlot.Popup,
                .RequestedScope = DRAVOLIOFloatScope.Owner,
                .RequestedLayer = DRAVOLIOFloatLayerLevel.Interactive,
                .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                .AnchorRectPx = ResolveAdvancedAnchorBoundsPx(_advancedSuggestionPopupDpi),
                .InitialBoundsPx = boundsPx,
                .AvailableBoundsPx = New SKRect(0.0F, 0.0F, Math.Max(boundsPx.Right, boundsPx.Width), Math.Max(boundsPx.Bottom, boundsPx.Height)),
                .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.DropDownList()
            }
            Return runtime.Show(request)
        End Function

        Private Function ResolveAdvancedFloatRuntime() As DRAVOLIOFloatRuntime
            If _advancedRuntimeServices Is Nothing Then Return Nothing
            Return _advancedRuntimeServices.TryGetFloatRuntime()
        End Function

        ''' <summary>
        ''' The anchor is rebuilt from the current layout on every call. A result of 1 px or smaller
        ''' on either side comes back as SKRect.Empty, which callers test by width and height.
        ''' </summary>
        Private Function ResolveAdvancedAnchorBoundsPx(dpi As Single) As SKRect
            Dim normalizedDpi = PixelSnap.SafeDpi(dpi)
            ' Typing makes the cached slot stale before TextChanged runs, so the slot is rebuilt
            ' from the current bounds here rather than read strictly.
            Dim boundsPx = DRAVOLIOLayoutSlotBoundsResolver.ResolvePixel(Me, DRAVOLIOLayoutSlotBoundsRole.FloatAnchor, normalizedDpi)
            If boundsPx.Width > 1.0F AndAlso boundsPx.Height > 1.0F Then Return boundsPx
            Return SKRect.Empty
        End Function

        ''' <summary>
        ''' The runtime's surface size is preferred when both sides exceed 1 px. Otherwise a size is
        ''' derived from the anchor. For example, an anchor with right 400 and bottom 60 gives
        ''' 448×280, while a small anchor near the origin gets the floor of 320×240.
        ''' </summary>
        Private Function ResolveAdvancedSurfaceSizePx(anchorBoundsPx As SKRect) As SKSizeI
            If _advancedRuntimeServices IsNot Nothing Then
                Dim viewportSizePx = _advancedRuntimeServices.TryGetSurfaceSizePx()
                If viewportSizePx.Width > 1 AndAlso viewportSizePx.Height > 1 Then Return viewportSizePx
            End If
            Return New SKSizeI(
                CInt(Math.Max(320.0F, anchorBoundsPx.Right + 48.0F)),
                CInt(Math.Max(240.0F, anchorBoundsPx.Bottom + 220.0F)))
        End Function

        ''' <summary>
        ''' Each visible row takes 36 units plus 14 for padding, all scaled by DPI, and the width is
        ''' at least 220 scaled units. For example, 3 items at DPI 1.5 give a height of (3×36 +
        ''' 14)×1.5 = 183 px and a width of at least 330 px. Ten items still count as six rows.
        ''' </summary>
        Private Shared Function CalculateAdvancedPopupSizePx(anchorBoundsPx As SKRect, itemCount As Integer, dpi As Single) As SKSize
            Dim safeDpi = PixelSnap.SafeDpi(dpi)
            Dim visibleRows = DRAVOLIOSearchTextBoxPolicy.ResolveVisibleSuggestionRows(itemCount)
            Dim popupWidth = Math.Max(anchorBoundsPx.Width, 220.0F * safeDpi)
            Dim popupHeight = ((visibleRows * 36.0F) + 14.0F) * safeDpi
            Return New SKSize(popupWidth, popupHeight)
        End Function

        ''' <summary>
        ''' Disabling, hiding and detaching each close the popup before the base reacts, so no
        ''' suggestion list outlives a control that can no longer take input.
        ''' </summary>
        Protected Overrides Sub OnEnabledChanged()
            CloseAdvancedSuggestionPopup()
            MyBase.OnEnabledChanged()
        End Sub

        Protected Overrides Sub OnVisibleChanged()
            CloseAdvancedSuggestionPopup()
            MyBase.OnVisibleChanged()
        End Sub

        Protected Overrides Sub OnDetached()
            CloseAdvancedSuggestionPopup()
            MyBase.OnDetached()
        End Sub

#End Region

    End Class

End Namespace
