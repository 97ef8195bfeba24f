' A command palette control that lists commands from a registry, filters and ranks them against a
' typed query, draws a header, a search box and a scrollable list of rows with SkiaSharp, and runs
' the selected command through the registry. The registry is either the palette's own, filled by
' AddCommand, or one bound through AttachCommandRegistryInternal. Query, selection and count
' operations all rebuild the row list through BuildEntries and BuildRows from a fresh registry
' snapshot, so each call reflects the registry as it is then. Render caches the last pixel bounds,
' DPI, layout plan and drawn rows, and hit testing, wheel scrolling and visible-row counts read
' those cached values between paints. _selectedIndex, _hoverIndex and _topRowIndex all index into
' the sorted, capped row list, and NormalizeViewportState keeps them inside it after commands,
' query or selection change.
Option Strict On
Option Explicit On

Imports System.Windows.Forms
Imports ZenleNor.CommandActions
Imports ZenleNor.Composition
Imports ZenleNor.Architecture
Imports ZenleNor.Diagnostics
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Controls

    ''' <summary>
    ''' DRAVOLIO-owned command palette surface for command discovery and command execution.
    ''' The palette stays inside the DRAVOLIO control/runtime model and renders as a native surface.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOCommandPalette
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements ZenleNor.Layout.IMASIntrinsicSizeContract

        ''' <summary>
        ''' Resolved once for the type and shared by all instances; DrawSurface passes it to the
        ''' layered shadow painter and to the surface-radius lookup.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract =
            DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOCommandPalette))

        ''' <summary>
        ''' Registry the palette creates for itself; AddCommand registers only here, and
        ''' RemoveCommand and ClearCommands release commands only from this registry, never from an
        ''' attached one.
        ''' </summary>
        Private ReadOnly _ownedRegistry As DRAVOLIOCommandRegistry =
            DRAVOLIOCommandRegistry.Create()

        ''' <summary>
        ''' Owned by the palette and disposed in Dispose when disposing is True.
        ''' </summary>
        Private ReadOnly _shadowPainter As New DRAVOLIOShadowPainter()

        ''' <summary>
        ''' Registry used to list, check and execute commands; AttachCommandRegistryInternal
        ''' replaces it, and AddCommand switches it back to _ownedRegistry.
        ''' </summary>
        Private _activeRegistry As DRAVOLIOCommandRegistry = _ownedRegistry
        ''' <summary>
        ''' Optional id filter on the active registry, compared without regard to case: when empty,
        ''' BuildEntries lists every command in the snapshot; when filled, only these ids.
        ''' </summary>
        Private ReadOnly _boundCommandIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' Most recently executed ids first, at most eight, maintained by RecordRecentCommand; a
        ''' position in this list sets the recent weight that orders rows while the query is empty.
        ''' </summary>
        Private ReadOnly _recentCommandIds As New List(Of String)()
        ''' <summary>
        ''' Rows from the last paint together with their pixel bounds; ResolveRowIndexAt hit-tests
        ''' against them, so mouse input always sees the layout as it was last drawn.
        ''' </summary>
        Private _lastRows As PaletteRow() = New PaletteRow() {}
        ''' <summary>
        ''' Stays empty until the first Render; while empty, ResolveVisibleRowCount assumes
        ''' MaxRenderedRows rows fit.
        ''' </summary>
        Private _lastBoundsPx As SKRect = SKRect.Empty
        Private _lastDpi As Single = 1.0!
        ''' <summary>
        ''' Layout plan cached by Render and reused outside painting by BuildRows,
        ''' ResolveVisibleRowCount and WantsPointerWheel.
        ''' </summary>
        Private _lastLayoutPlan As DRAVOLIOCommandPaletteLayoutPlan = DRAVOLIOCommandPaletteLayoutPlan.Create(Nothing)
        ''' <summary>
        ''' Position in the sorted row list of the first row drawn; the mouse wheel moves it one row
        ''' per notification, and selection changes may scroll it to keep the selected row visible.
        ''' </summary>
        Private _topRowIndex As Integer

        Private _title As String = "Command Palette"
        Private _placeholderText As String = "Type a command or action name"
        Private _emptyText As String = "No matching commands"
        Private _query As String = String.Empty
        ''' <summary>
        ''' -1 means no selection; otherwise an index into the full sorted, capped row list, not
        ''' into the visible window.
        ''' </summary>
        Private _selectedIndex As Integer = -1
        ''' <summary>
        ''' Set from the last painted rows by OnMouseMove and cleared to -1 by OnMouseLeave; uses
        ''' the same absolute row positions as _selectedIndex.
        ''' </summary>
        Private _hoverIndex As Integer = -1
        Private _disposedLocal As Boolean

        Public Event SelectionChanged As EventHandler
        Public Event CommandExecuted As EventHandler
        Public Event CommandsChanged As EventHandler

        ''' <summary>
        ''' Runs the same refresh that follows any command change; the owned registry starts empty,
        ''' so there are no rows, the selection stays -1 and no event is raised.
        ''' </summary>
        Public Sub New()
            RefreshSelectionAfterCommandsChanged()
        End Sub

        ''' <summary>
        ''' Writes the private field through the initializer, so the Title setter's events and
        ''' layout request do not run; a null or blank title falls back to the default text.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing) As DRAVOLIOCommandPalette
            Return New DRAVOLIOCommandPalette() With {
                ._title = NormalizeText(title, "Command Palette")
            }
        End Function

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Trimming and the fallback are applied before the comparison, so assigning "
                ' Command Palette " to the default title changes nothing and raises nothing.
                Dim normalized = NormalizeText(value, "Command Palette")
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return

                _title = normalized
                RaiseTextChanged()
                ' Among the text properties only Title asks for a size layout refresh;
                ' PlaceholderText and EmptyText only raise TextChanged and repaint.
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOCommandPalette.Title")
                InvalidateVisual()
            End Set
        End Property

        Public Property PlaceholderText As String
            Get
                Return _placeholderText
            End Get
            Set(value As String)
                Dim normalized = NormalizeText(value, "Type a command or action name")
                If String.Equals(_placeholderText, normalized, StringComparison.Ordinal) Then Return

                _placeholderText = normalized
                RaiseTextChanged()
                InvalidateVisual()
            End Set
        End Property

        Public Property EmptyText As String
            Get
                Return _emptyText
            End Get
            Set(value As String)
                Dim normalized = NormalizeText(value, "No matching commands")
                If String.Equals(_emptyText, normalized, StringComparison.Ordinal) Then Return

                _emptyText = normalized
                RaiseTextChanged()
                InvalidateVisual()
            End Set
        End Property

        Public Property Query As String
            Get
                Return _query
            End Get
            Set(value As String)
                ' NormalizeQuery strips leading whitespace only, so " open" and "open" are the
                ' same query while a trailing space is kept as part of it.
                Dim normalized = NormalizeQuery(value)
                If String.Equals(_query, normalized, StringComparison.Ordinal) Then Return

                _query = normalized
                ' A new query restarts at the top of the list and selects row 0 when anything
                ' matches, -1 otherwise; SelectionChanged is raised on every query change, even
                ' when the index stays 0.
                _topRowIndex = 0
                _selectedIndex = ResolveFirstSelectableIndex(BuildRows(SKRect.Empty))
                RaiseTextChanged()
                RaiseSelectionChangedSafe()
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property CommandCount As Integer
            Get
                ' Counts commands after the bound-id filter but before query filtering and the
                ' MaxRenderedRows cap; DrawHeader shows it as the total.
                Return BuildEntries().Length
            End Get
        End Property

        Public ReadOnly Property ResultCount As Integer
            Get
                ' Counts rows that match the current query, capped at MaxRenderedRows; the cap is
                ' applied after sorting, so the highest ranked rows are the ones counted.
                Return BuildRows(SKRect.Empty).Length
            End Get
        End Property

        Public ReadOnly Property SelectedIndex As Integer
            Get
                Return _selectedIndex
            End Get
        End Property

        Public ReadOnly Property SelectedCommandId As String
            Get
                ' Rebuilds the rows, so the id is whichever command now sits at the stored index;
                ' an index outside the list, including -1, yields an empty string.
                Dim rows = BuildRows(SKRect.Empty)
                If _selectedIndex < 0 OrElse _selectedIndex >= rows.Length Then Return String.Empty
                If rows(_selectedIndex) Is Nothing OrElse rows(_selectedIndex).Entry Is Nothing Then Return String.Empty
                Return rows(_selectedIndex).Entry.CommandId
            End Get
        End Property

        Public Function AddCommand(commandId As String,
                                   text As String,
                                   execute As Action,
                                   Optional canExecute As Func(Of Boolean) = Nothing,
                                   Optional category As String = Nothing,
                                   Optional description As String = Nothing) As DRAVOLIOCommandPalette
            ' Ids go through the registry's own normalization; one that normalizes to empty is
            ' rejected before anything is registered.
            Dim normalizedCommandId = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
            If normalizedCommandId.Length = 0 Then
                Throw New ArgumentException("A command id is required.", NameOf(commandId))
            End If

            If execute Is Nothing Then Throw New ArgumentNullException(NameOf(execute))

            ' Adapts the parameterless canExecute to the registry's context-taking guard; without
            ' one, Nothing is passed as the guard.
            Dim executionGuardCallback As Func(Of DRAVOLIOCommandExecutionContext, Boolean) = Nothing
            If canExecute IsNot Nothing Then
                executionGuardCallback = Function(context) canExecute.Invoke()
            End If

            ' Adding a command always puts the palette back on its owned registry, even after an
            ' external registry was attached.
            _activeRegistry = _ownedRegistry
            _ownedRegistry.Register(
                normalizedCommandId,
                NormalizeText(text, normalizedCommandId),
                Sub(context) execute.Invoke(),
                executionGuardCallback,
                Nothing,
                NormalizeText(category, String.Empty),
                NormalizeText(description, String.Empty))
            ' Binding replaces the palette's id set, so every command the owned registry holds is
            ' bound again, not only the one just added.
            _ownedRegistry.BindCommandPalette(Me, Name, _ownedRegistry.CreateSnapshot().Commands.Select(Function(entry) entry.CommandId).ToArray())

            ' Selection is reset to the first row before the layout request and repaint, and
            ' CommandsChanged is raised last, so its handlers already see the updated selection.
            RefreshSelectionAfterCommandsChanged()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOCommandPalette.AddCommand")
            InvalidateVisual()
            RaiseCommandsChangedSafe()

            Return Me
        End Function

        Public Function RemoveCommand(commandId As String) As DRAVOLIOCommandPalette
            Dim normalizedCommandId = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
            If normalizedCommandId.Length = 0 Then Return Me

            ' With an attached registry nothing is released there; the id is only dropped from the
            ' bound-id filter before the selection refresh.
            If Object.ReferenceEquals(_activeRegistry, _ownedRegistry) Then
                _ownedRegistry.ReleaseRegisteredCommand(normalizedCommandId)
            End If

            _boundCommandIds.Remove(normalizedCommandId)
            RefreshSelectionAfterCommandsChanged()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOCommandPalette.RemoveCommand")
            InvalidateVisual()
            RaiseCommandsChangedSafe()

            Return Me
        End Function

        Public Function ClearCommands() As DRAVOLIOCommandPalette
            ' Only the owned registry's commands are released; an attached registry is left as it
            ' is.
            If Object.ReferenceEquals(_activeRegistry, _ownedRegistry) Then
                For Each entry In _ownedRegistry.CreateSnapshot().Commands
                    If entry Is Nothing Then Continue For
                    _ownedRegistry.ReleaseRegisteredCommand(entry.CommandId)
                Next
            End If
            _boundCommandIds.Clear()
            ' Selection and hover are cleared directly rather than through SelectIndex, so
            ' SelectionChanged below is raised even when nothing was selected.
            _selectedIndex = -1
            _hoverIndex = -1
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOCommandPalette.ClearCommands")
            InvalidateVisual()
            RaiseSelectionChangedSafe()
            RaiseCommandsChangedSafe()
            Return Me
        End Function

        Public Function ExecuteSelectedCommand() As Boolean
            ' SelectedCommandId rebuilds the rows, so the command executed is whichever one
            ' occupies _selectedIndex at this moment.
            Dim commandId = SelectedCommandId
            If commandId.Length = 0 OrElse _activeRegistry Is Nothing Then Return False

            ' The palette identifies itself to the registry by surface kind, source name and
            ' instance; only a non-null result with Executed True counts as success, and anything
            ' else returns False without touching the recent list.
            Dim result = _activeRegistry.TryExecute(
                commandId,
                DRAVOLIOCommandBindingSurfaceKind.CommandPalette,
                ResolveSourceName(),
                Me)
            If result IsNot Nothing AndAlso result.Executed Then
                ' Recorded before CommandExecuted is raised, so a handler that lists rows with an
                ' empty query already sees this command ranked first.
                RecordRecentCommand(commandId)
                RaiseCommandExecutedSafe()
                InvalidateVisual()
                Return True
            End If

            Return False
        End Function

        Public Function SelectNext() As DRAVOLIOCommandPalette
            MoveSelection(1)
            Return Me
        End Function

        Public Function SelectPrevious() As DRAVOLIOCommandPalette
            MoveSelection(-1)
            Return Me
        End Function

        ''' <summary>
        ''' Like WithQuery, this goes through the property, so normalization, change checks and
        ''' events apply exactly as with a direct assignment.
        ''' </summary>
        Public Function WithTitle(value As String) As DRAVOLIOCommandPalette
            Title = value
            Return Me
        End Function

        Public Function WithQuery(value As String) As DRAVOLIOCommandPalette
            Query = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOCommandPalette
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Binds the palette to an external registry and a subset of its ids; a null registry is
        ''' ignored and leaves the current registry, filter and name untouched.
        ''' </summary>
        Friend Sub AttachCommandRegistryInternal(registry As DRAVOLIOCommandRegistry,
                                                 sourceName As String,
                                                 commandIds As IEnumerable(Of String))
            If registry Is Nothing Then Return

            _activeRegistry = registry
            _boundCommandIds.Clear()

            ' Ids are normalized and empty ones dropped; a null or empty sequence leaves the
            ' filter empty, which BuildEntries treats as showing every command of the registry.
            If commandIds IsNot Nothing Then
                For Each commandId In commandIds
                    Dim normalized = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
                    If normalized.Length > 0 Then
                        _boundCommandIds.Add(normalized)
                    End If
                Next
            End If

            ' A non-blank source name renames the control, and ResolveSourceName then passes that
            ' name to CanExecute and TryExecute.
            If Not String.IsNullOrWhiteSpace(sourceName) Then
                Name = sourceName.Trim()
            End If

            RefreshSelectionAfterCommandsChanged()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOCommandPalette.AttachCommandRegistryInternal")
            InvalidateVisual()
            RaiseCommandsChangedSafe()
        End Sub

        ''' <summary>
        ''' Both layout hooks run the full intrinsic measurement and keep one field of its result;
        ''' the layout context is converted by CreateSizeContext first.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' The result does not depend on commands or text: preferred and minimum sizes come from
        ''' fixed CommandPaletteTokens values and the maximum is unbounded in both directions, after
        ''' which DRAVOLIOSizeResolver applies the size intent and the default padding.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext,
                                             intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements ZenleNor.Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim resolvedContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Dim preferredPx = New SKSize(CommandPaletteTokens.DesiredWidthDip, CommandPaletteTokens.DesiredHeightDip)
            Dim minPx = New SKSize(CommandPaletteTokens.MinWidthDip, CommandPaletteTokens.MinHeightDip)
            Dim defaultPaddingPx = New DRAVOLIOLayoutInset(CommandPaletteTokens.PaddingDip, CommandPaletteTokens.PaddingDip, CommandPaletteTokens.PaddingDip, CommandPaletteTokens.PaddingDip)

            Return DRAVOLIOSizeResolver.FromMeasured(
                preferredPx,
                minPx,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                resolvedContext,
                True,
                True,
                defaultPaddingPx,
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            ' A surface one pixel or less across draws nothing and leaves the bounds, plan and
            ' rows cached by the previous paint in place.
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            ' The snapped bounds, DPI and plan are stored before drawing, so input handlers
            ' running between paints work in the same coordinates as the pixels on screen.
            Dim dpi = PixelSnap.SafeDpi(ctx.Dpi)
            Dim boundsPx = PixelSnap.SnapRect(pixelBounds, dpi)
            Dim layoutPlan = DRAVOLIOCommandPaletteLayoutPlan.Create(ctx, boundsPx, Me.SizeIntent)
            _lastDpi = dpi
            _lastLayoutPlan = layoutPlan
            _lastBoundsPx = boundsPx

            ' Drawing order is the stacking order: shadow and surface first, then the header, the
            ' search box and the rows on top.
            DrawSurface(canvas, ctx, boundsPx, layoutPlan)
            DrawHeader(canvas, ctx, boundsPx, layoutPlan)
            DrawSearch(canvas, ctx, boundsPx, layoutPlan)
            DrawRows(canvas, ctx, boundsPx, layoutPlan)
        End Sub

        Private Sub DrawSurface(canvas As SKCanvas,
                                ctx As JalriRexContext,
                                bounds As SKRect,
                                plan As DRAVOLIOCommandPaletteLayoutPlan)
            Dim dpi = plan.Dpi
            ' Takes the larger of the plan's radius and the contract's surface radius for these
            ' bounds, so the material path and the fallback fill use the same corners.
            Dim cornerRadiusPx As Single = Math.Max(plan.CornerRadiusPx,
                                                    DRAVOLIOVisualPrimitivesPainter.ResolveSurfaceRadiusPx(_contract, bounds, dpi))

            ' The shadow is drawn on every path, including when the popup material below succeeds.
            _shadowPainter.DrawLayeredShadow(canvas, bounds, _contract, dpi, ctx.SurfaceTheme)

            ' When the popup-surface gateway draws the material itself, the fallback fill and
            ' accent border are skipped.
            If DRAVOLIOSurfaceMaterialComponentGateway.TryDrawPopupSurface(
            canvas,
            ctx,
            bounds,
            "auto",
            dpi,
            cornerRadiusPx,
            1.0F,
            5,
            4,
            DRAVOLIOSurfaceFrameStrength.Level4) Then
                Return
            End If

            ' Fallback path: a translucent panel fill followed by an accent-colored border of the
            ' plan's stroke width on the same rounded rectangle.
            Dim panel = ResolvePanelColor(ctx).WithAlpha(CommandPaletteTokens.SurfaceAlpha)
            Using fillPaint = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = panel}
                canvas.DrawRoundRect(bounds, cornerRadiusPx, cornerRadiusPx, fillPaint)
            End Using

            Using strokePaint = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = plan.StrokePx, .Color = ResolveAccentColor(ctx).WithAlpha(CommandPaletteTokens.BorderAlpha)}
                canvas.DrawRoundRect(bounds, cornerRadiusPx, cornerRadiusPx, strokePaint)
            End Using
        End Sub

        Private Sub DrawHeader(canvas As SKCanvas,
                               ctx As JalriRexContext,
                               bounds As SKRect,
                               plan As DRAVOLIOCommandPaletteLayoutPlan)
            ' The header is optional in the plan; nothing is drawn when the plan hides it or its
            ' rectangle is one pixel or smaller.
            If plan Is Nothing OrElse Not plan.ShowHeader Then Return

            Dim dpi = plan.MetricDpi
            Dim headerRect = plan.ResolveHeaderRect(bounds)
            If headerRect.Width <= 1.0F OrElse headerRect.Height <= 1.0F Then Return

            ' With metadata, the header is split at its midpoint: the count text takes the right
            ' half and the title stops 8 DIP before it, so at DPI 1.5 a header from 0 to 400 px
            ' gives the title 0 to 188 px and the metadata 200 to 400 px.
            Dim metadataRect = If(plan.ShowMetadata,
                                  New SKRect(headerRect.MidX, headerRect.Top, headerRect.Right, headerRect.Bottom),
                                  SKRect.Empty)
            Dim titleRect = If(plan.ShowMetadata,
                               New SKRect(headerRect.Left, headerRect.Top, metadataRect.Left - (8.0F * dpi), headerRect.Bottom),
                               headerRect)
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        _title,
                                                        titleRect,
                                                        dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.Title,
                                                        ResolveTitleColor(ctx).WithAlpha(CommandPaletteTokens.TitleAlpha),
                                                        TypographyTextPrimitives.TextAlign.Left,
                                                        False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)

            If Not plan.ShowMetadata Then Return

            ' ResultCount and CommandCount each rebuild from a fresh registry snapshot during this
            ' paint; both numbers use the current culture's formatting.
            Dim metadata = $"{ResultCount.ToString(Globalization.CultureInfo.CurrentCulture)} results / {CommandCount.ToString(Globalization.CultureInfo.CurrentCulture)}"
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        metadata,
                                                        metadataRect,
                                                        dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.Caption2,
                                                        ResolveMutedColor(ctx).WithAlpha(CommandPaletteTokens.MutedAlpha),
                                                        TypographyTextPrimitives.TextAlign.Right,
                                                        False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        End Sub

        Private Sub DrawSearch(canvas As SKCanvas,
                               ctx As JalriRexContext,
                               bounds As SKRect,
                               plan As DRAVOLIOCommandPaletteLayoutPlan)
            Dim dpi = plan.MetricDpi
            ' Comes from the plan; ResolveSearchRect substitutes a default plan when none is
            ' given.
            Dim searchRect = ResolveSearchRect(bounds, plan)
            Dim searchRadius = plan.SearchRadiusPx

            Using fillPaint = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = ResolveInputColor(ctx).WithAlpha(CommandPaletteTokens.SearchFillAlpha)}
                canvas.DrawRoundRect(searchRect, searchRadius, searchRadius, fillPaint)
            End Using

            ' Keyboard focus switches the border to the thicker focus stroke and focus alpha;
            ' otherwise it uses the regular stroke and border alpha.
            Using strokePaint = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = If(HasKeyboardFocusVisual(), plan.FocusStrokePx, plan.StrokePx), .Color = ResolveAccentColor(ctx).WithAlpha(If(HasKeyboardFocusVisual(), CommandPaletteTokens.FocusAlpha, CommandPaletteTokens.BorderAlpha))}
                canvas.DrawRoundRect(searchRect, searchRadius, searchRadius, strokePaint)
            End Using

            ' Inset by the row horizontal padding so the query text lines up with the content of
            ' the rows below.
            Dim queryRect = New SKRect(searchRect.Left + plan.RowPaddingHorizontalPx,
                                       searchRect.Top,
                                       searchRect.Right - plan.RowPaddingHorizontalPx,
                                       searchRect.Bottom)
            ' An empty query shows the placeholder in the muted color; any query text, even a
            ' single trailing space, is drawn instead in the body color.
            Dim isQueryVisible = _query.Length > 0
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        If(isQueryVisible, _query, _placeholderText),
                                                        queryRect,
                                                        dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                                                        If(isQueryVisible, ResolveTitleColor(ctx).WithAlpha(CommandPaletteTokens.BodyAlpha), ResolveMutedColor(ctx).WithAlpha(CommandPaletteTokens.MutedAlpha)),
                                                        TypographyTextPrimitives.TextAlign.Left,
                                                        False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        End Sub

        Private Sub DrawRows(canvas As SKCanvas,
                             ctx As JalriRexContext,
                             bounds As SKRect,
                             plan As DRAVOLIOCommandPaletteLayoutPlan)
            ' Runs before the rows are built, so the selection is clamped into the list this
            ' paint draws. The scroll offset is kept, clamped to the current list.
            Dim topRowIndex = _topRowIndex
            ' Raising is suppressed so a clamp made during paint does not raise SelectionChanged
            ' from inside Render.
            NormalizeViewportState(raiseSelectionChanged:=False)
            _topRowIndex = Math.Max(0, Math.Min(topRowIndex, ResolveMaxTopRowIndex()))
            ' Built with bounds, so only rows that fit from _topRowIndex on are produced, and each
            ' one asks the registry whether it can execute, which decides whether it is drawn
            ' muted.
            Dim rows = BuildRows(bounds, plan, True)
            ' Stored even when empty, so a click after an empty paint finds no row.
            _lastRows = rows
            If rows.Length = 0 Then
                DrawEmpty(canvas, ctx, bounds, plan)
                Return
            End If

            For i = 0 To rows.Length - 1
                DrawRow(canvas, ctx, rows(i), plan)
            Next
        End Sub

        Private Sub DrawEmpty(canvas As SKCanvas,
                              ctx As JalriRexContext,
                              bounds As SKRect,
                              plan As DRAVOLIOCommandPaletteLayoutPlan)
            Dim dpi = plan.MetricDpi
            Dim resultsRect = ResolveResultsRect(bounds, plan)
            ' Three lines are stacked around the middle of the results area: in DIP the title
            ' spans MidY-34 to MidY-10, the hint MidY-6 to MidY+16 and the key footer MidY+20 to
            ' MidY+40, each multiplied by the DPI.
            Dim titleCenterY = resultsRect.MidY - (18.0F * dpi)
            Dim titleRect = New SKRect(resultsRect.Left, titleCenterY - (16.0F * dpi), resultsRect.Right, titleCenterY + (8.0F * dpi))
            Dim bodyRect = New SKRect(resultsRect.Left, titleRect.Bottom + (4.0F * dpi), resultsRect.Right, titleRect.Bottom + (26.0F * dpi))
            Dim footerRect = New SKRect(resultsRect.Left, bodyRect.Bottom + (4.0F * dpi), resultsRect.Right, bodyRect.Bottom + (24.0F * dpi))
            ' The hint depends on whether the list is empty because nothing matched the query or
            ' because there is no query yet.
            Dim emptyBody = If(_query.Length > 0,
                               "Try a shorter phrase, category, or command id.",
                               "Start typing to filter commands.")

            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        _emptyText,
                                                        titleRect,
                                                        dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                                                        ResolveMutedColor(ctx).WithAlpha(CommandPaletteTokens.EmptyAlpha),
                                                        TypographyTextPrimitives.TextAlign.Center,
                                                        False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        emptyBody,
                                                        bodyRect,
                                                        dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.Caption1,
                                                        ResolveMutedColor(ctx).WithAlpha(CommandPaletteTokens.MutedAlpha),
                                                        TypographyTextPrimitives.TextAlign.Center,
                                                        False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            ' The footer lists keys that OnKeyDown handles: Up and Down move the selection, Enter
            ' executes and Escape clears the query.
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        "↑ ↓ navigate  •  Enter execute  •  Esc clears query",
                                                        footerRect,
                                                        dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.Caption2,
                                                        ResolveMutedColor(ctx).WithAlpha(104),
                                                        TypographyTextPrimitives.TextAlign.Center,
                                                        False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
        End Sub

        Private Sub DrawRow(canvas As SKCanvas,
                            ctx As JalriRexContext,
                            row As PaletteRow,
                            plan As DRAVOLIOCommandPaletteLayoutPlan)
            ' Rows without an entry are skipped; only rows built with bounds reach here.
            If row Is Nothing OrElse row.Entry Is Nothing Then Return

            Dim dpi = plan.MetricDpi
            Dim rowRect = row.BoundsPx
            ' Rows whose rectangle collapsed, such as a last row shortened to fit the results
            ' area, are skipped when one pixel or less tall.
            If rowRect.Width <= 1.0F OrElse rowRect.Height <= 1.0F Then Return

            ' Both compare the row's absolute position in the sorted list, which is what
            ' _selectedIndex and _hoverIndex hold.
            Dim isSelected = row.Index = _selectedIndex
            Dim isHovered = row.Index = _hoverIndex

            ' When a row is both selected and hovered, the selected alpha wins for the fill.
            If isSelected OrElse isHovered Then
                Using highlightPaint = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = ResolveAccentColor(ctx).WithAlpha(If(isSelected, CommandPaletteTokens.RowSelectedAlpha, CommandPaletteTokens.RowHoverAlpha))}
                    Dim radius = plan.RowRadiusPx
                    canvas.DrawRoundRect(rowRect, radius, radius, highlightPaint)
                End Using
            End If

            If isSelected Then
                Using accentPaint = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = ResolveAccentColor(ctx).WithAlpha(190)}
                    ' The selection bar is 3 DIP wide at the row's left edge and inset 8 DIP from
                    ' top and bottom; at DPI 2 on an 88 px row starting at 0 it spans 16 to 72 px
                    ' vertically and 6 px across.
                    Dim accentRect = New SKRect(rowRect.Left, rowRect.Top + (8.0F * dpi), rowRect.Left + (3.0F * dpi), rowRect.Bottom - (8.0F * dpi))
                    canvas.DrawRoundRect(accentRect, 1.5F * dpi, 1.5F * dpi, accentPaint)
                End Using
            End If

            Dim contentLeft = rowRect.Left + plan.RowPaddingHorizontalPx
            Dim contentRight = rowRect.Right - plan.RowPaddingHorizontalPx
            ' Each side column is limited both by the plan and by a share of the row width: a 600
            ' px row with CategoryWidthPx 180 gets min(180, 156) = 156 px for the category, and
            ' the shortcut gets at most 108 px.
            Dim categoryWidth = If(plan.ShowCategory, Math.Min(plan.CategoryWidthPx, rowRect.Width * 0.26F), 0.0F)
            Dim shortcutWidth = If(plan.ShowShortcut, Math.Min(plan.ShortcutWidthPx, rowRect.Width * 0.18F), 0.0F)
            Dim categoryRect = New SKRect(contentLeft, rowRect.Top, contentLeft + categoryWidth, rowRect.Bottom)
            Dim shortcutRect = New SKRect(contentRight - shortcutWidth, rowRect.Top, contentRight, rowRect.Bottom)
            Dim textLeft = If(plan.ShowCategory, categoryRect.Right + (8.0F * dpi), contentLeft)
            Dim textRight = If(plan.ShowShortcut, shortcutRect.Left - (8.0F * dpi), contentRight)
            ' When the side columns leave no room for text, the title and description extend to
            ' the right content edge instead.
            If textRight < textLeft Then textRight = contentRight

            ' With a description line, the title gets a fixed 20 DIP band and the description
            ' takes the rest of the inner height below a 2 DIP gap; without one, the title fills
            ' the whole inner height.
            Dim textHeight = If(plan.ShowDescription, 20.0F * dpi, rowRect.Height - (plan.RowPaddingVerticalPx * 2.0F))
            Dim titleRect = New SKRect(textLeft,
                                       rowRect.Top + plan.RowPaddingVerticalPx,
                                       textRight,
                                       rowRect.Top + plan.RowPaddingVerticalPx + textHeight)
            Dim descriptionRect = New SKRect(titleRect.Left, titleRect.Bottom + (2.0F * dpi), titleRect.Right, rowRect.Bottom - plan.RowPaddingVerticalPx)
            ' Rows the registry reports as not executable draw both title and secondary text with
            ' the disabled alpha.
            Dim titleColor = If(row.Enabled,
                                ResolveTitleColor(ctx).WithAlpha(CommandPaletteTokens.BodyAlpha),
                                ResolveMutedColor(ctx).WithAlpha(CommandPaletteTokens.DisabledAlpha))
            Dim mutedColor = ResolveMutedColor(ctx).WithAlpha(If(row.Enabled, CommandPaletteTokens.MutedAlpha, CommandPaletteTokens.DisabledAlpha))

            ' The category chip is drawn only when the column is wider than 8 DIP; a missing or
            ' empty category shows the word Command.
            If plan.ShowCategory AndAlso categoryRect.Width > (8.0F * dpi) Then
                Dim categoryText = If(row.Entry.Category, String.Empty)
                If categoryText.Length = 0 Then categoryText = "Command"
                ' The chip is 20 DIP tall, centred on the row, and stops 4 DIP short of the column
                ' edge; recently executed commands get a stronger fill.
                Dim chipRect = PixelSnap.SnapRect(New SKRect(categoryRect.Left, categoryRect.MidY - (10.0F * dpi), categoryRect.Right - (4.0F * dpi), categoryRect.MidY + (10.0F * dpi)), dpi)
                Using chipPaint = New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = ResolveAccentColor(ctx).WithAlpha(If(row.IsRecent, CByte(38), CByte(24)))}
                    canvas.DrawRoundRect(chipRect, 10.0F * dpi, 10.0F * dpi, chipPaint)
                End Using
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, categoryText,
                                                            InsetHorizontal(chipRect, 8.0F * dpi), dpi,
                                                            DRAVOLIOTypography.DRAVOLIOTextStyle.Caption2,
                                                            mutedColor, TypographyTextPrimitives.TextAlign.Center,
                                                            False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            End If

            ' The star marks recent commands only while the list is unfiltered, where recent
            ' commands are also sorted first.
            Dim titleText = If(row.IsRecent AndAlso _query.Length = 0, "★ " & row.Entry.Text, row.Entry.Text)
            TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                        ctx,
                                                        titleText,
                                                        titleRect,
                                                        dpi,
                                                        DRAVOLIOTypography.DRAVOLIOTextStyle.Body,
                                                        titleColor,
                                                        TypographyTextPrimitives.TextAlign.Left,
                                                        False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)

            If plan.ShowDescription AndAlso descriptionRect.Height > (8.0F * dpi) Then
                ' A missing or empty description falls back to the command id, so the second line
                ' is never blank.
                Dim description = If(row.Entry.Description, String.Empty)
                If description.Length = 0 Then
                    description = row.Entry.CommandId
                End If
                TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                            ctx,
                                                            description,
                                                            descriptionRect,
                                                            dpi,
                                                            DRAVOLIOTypography.DRAVOLIOTextStyle.Caption1,
                                                            mutedColor,
                                                            TypographyTextPrimitives.TextAlign.Left,
                                                            False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            End If

            If plan.ShowShortcut AndAlso shortcutRect.Width > (8.0F * dpi) Then
                Dim shortcutText = If(row.Entry.ShortcutText, String.Empty)
                ' Without a shortcut, a filtered row shows its match score instead; with an empty
                ' query every score is the constant 1000, so no substitute is shown.
                If shortcutText.Length = 0 AndAlso row.Score > 0 AndAlso _query.Length > 0 Then
                    shortcutText = "score " & row.Score.ToString(Globalization.CultureInfo.InvariantCulture)
                End If
                TypographyTextPrimitives.DrawSingleLineText(canvas,
                                                            ctx,
                                                            shortcutText,
                                                            shortcutRect,
                                                            dpi,
                                                            DRAVOLIOTypography.DRAVOLIOTextStyle.Caption2,
                                                            mutedColor,
                                                            TypographyTextPrimitives.TextAlign.Right,
                                                            False, Nothing, 0.6F, 18, 0, 0.75F, Nothing, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Requests keyboard focus so OnKeyDown and OnTextInput receive keys and typed characters.
        ''' </summary>
        Protected Overrides Function WantsKeyboardFocus() As Boolean
            Return True
        End Function

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only button 1 is handled; a press on a drawn row selects it and consumes the event,
            ' and elsewhere the result is left to HitTest.
            If button <> 1 Then Return False

            Dim rowIndex = ResolveRowIndexAt(ptPx)
            If rowIndex >= 0 Then
                SelectIndex(rowIndex)
                Return True
            End If

            Return HitTest(ctx, ptPx)
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> 1 Then Return False

            Dim rowIndex = ResolveRowIndexAt(ptPx)
            ' A click executes only when the release lands on the row that is already selected,
            ' which the press over it ensures; pressing on one row and releasing on another
            ' selects the first and runs nothing.
            If rowIndex >= 0 AndAlso rowIndex = _selectedIndex Then
                ExecuteSelectedCommand()
                Return True
            End If

            Return False
        End Function

        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            ' Hover is resolved from the last painted rows; a repaint is requested only when the
            ' hovered row actually changes.
            Dim nextHover = ResolveRowIndexAt(ptPx)
            If _hoverIndex = nextHover Then Return

            _hoverIndex = nextHover
            InvalidateVisual()
        End Sub

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            If _hoverIndex < 0 Then Return
            _hoverIndex = -1
            InvalidateVisual()
        End Sub

        Friend Overrides Function WantsPointerWheel(ctx As JalriRexContext, ptPx As SKPoint) As Boolean
            ' Wheel input is claimed only over the results area of the last paint and only when
            ' there are more rows than fit; before the first paint the cached bounds are empty.
            If Not Visible OrElse Not Enabled Then Return False
            If Not ResolveResultsRect(_lastBoundsPx, _lastLayoutPlan).Contains(ptPx.X, ptPx.Y) Then Return False
            Return HasScrollableRows()
        End Function

        Friend Overrides Function CanHandlePointerWheel(ctx As JalriRexContext,
                                                        delta As Integer,
                                                        ptPx As SKPoint) As Boolean
            ' Also returns False at either end of the scroll range, where the list cannot move
            ' further in the wheel's direction.
            If delta = 0 OrElse Not WantsPointerWheel(ctx, ptPx) Then Return False
            Return CanScrollRows(delta)
        End Function

        Protected Overrides Sub OnMouseWheel(ctx As JalriRexContext, delta As Integer, ptPx As SKPoint)
            If Not CanScrollRows(delta) Then Return

            ' A negative delta scrolls toward later rows; each notification moves one row whatever
            ' the delta's size, clamped between 0 and ResolveMaxTopRowIndex.
            If delta < 0 Then
                _topRowIndex = Math.Min(ResolveMaxTopRowIndex(), _topRowIndex + 1)
            ElseIf delta > 0 Then
                _topRowIndex = Math.Max(0, _topRowIndex - 1)
            End If

            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            Select Case keyCode
                Case Keys.Up
                    MoveSelection(-1)
                    Return True
                Case Keys.Down
                    MoveSelection(1)
                    Return True
                Case Keys.PageUp
                    ' Page keys move by the visible row count of the last paint, at least one row;
                    ' selection 3 with six visible rows and seven results moves to 9 and is
                    ' clamped to 6.
                    MoveSelection(-Math.Max(1, ResolveVisibleRowCount()))
                    Return True
                Case Keys.PageDown
                    MoveSelection(Math.Max(1, ResolveVisibleRowCount()))
                    Return True
                Case Keys.Home
                    SelectIndex(0)
                    Return True
                Case Keys.End
                    ' Uses the last row index; with no rows this is -1, which SelectIndex treats
                    ' as clearing the selection.
                    SelectIndex(BuildRows(SKRect.Empty).Length - 1)
                    Return True
                Case Keys.Enter
                    ' Returns whether a command actually ran, so an unexecutable selection leaves
                    ' Enter unhandled.
                    Return ExecuteSelectedCommand()
                ' Backspace, Escape and Delete are consumed only when there is query text; on an
                ' empty query they reach the final Return False.
                Case Keys.Back
                    If _query.Length > 0 Then
                        ' Goes through the Query setter so the scroll and selection reset and the
                        ' events apply exactly as for any other query change.
                        Query = _query.Substring(0, _query.Length - 1)
                        Return True
                    End If
                Case Keys.Escape, Keys.Delete
                    If _query.Length > 0 Then
                        Query = String.Empty
                        Return True
                    End If
            End Select

            Return False
        End Function

        Protected Overrides Function OnTextInput(ctx As JalriRexContext, text As String) As Boolean
            If String.IsNullOrEmpty(text) Then Return False

            Dim changed = False
            For Each ch In text
                ' Control characters are skipped; Backspace, Enter and Escape arrive through
                ' OnKeyDown instead.
                If Not Char.IsControl(ch) Then
                    _query &= ch
                    changed = True
                End If
            Next

            If changed Then
                ' Leading whitespace typed into an empty query is stripped again here; the reset
                ' below repeats the Query setter's steps on the field directly.
                _query = NormalizeQuery(_query)
                _topRowIndex = 0
                _selectedIndex = ResolveFirstSelectableIndex(BuildRows(SKRect.Empty))
                RaiseTextChanged()
                RaiseSelectionChangedSafe()
                InvalidateVisual()
            End If

            Return changed
        End Function

        Private Function BuildEntries() As DRAVOLIOCommandCatalogEntry()
            If _activeRegistry Is Nothing Then Return New DRAVOLIOCommandCatalogEntry() {}
            ' Takes a fresh snapshot on every call and drops null entries, so every count and row
            ' list reflects the registry at that moment.
            Dim command = _activeRegistry.CreateSnapshot().Commands.Where(Function(entry) entry IsNot Nothing)
            ' An empty bound-id set means no filtering; otherwise only commands whose ids were
            ' bound are kept.
            If _boundCommandIds.Count > 0 Then
                command = command.Where(Function(entry) _boundCommandIds.Contains(entry.CommandId))
            End If
            Return command.ToArray()
        End Function

        Private Function BuildRows(boundsPx As SKRect,
                                   Optional plan As DRAVOLIOCommandPaletteLayoutPlan = Nothing,
                                   Optional withBounds As Boolean = False) As PaletteRow()
            Dim entries = BuildEntries()
            Dim normalizedQuery = _query

            If normalizedQuery.Length > 0 Then
                ' Matching and ranking use the same score: entries scoring 0 are dropped, higher
                ' scores come first, and ties are broken by category and then text, with null
                ' treated as empty.
                entries = entries.
                    Where(Function(entry) MatchesQuery(entry, normalizedQuery)).
                    OrderByDescending(Function(entry) CalculateQueryScore(entry, normalizedQuery)).
                    ThenBy(Function(entry) If(entry.Category, String.Empty)).
                    ThenBy(Function(entry) If(entry.Text, String.Empty)).
                    ToArray()
            Else
                ' Without a query every entry is kept; recently executed commands come first, the
                ' latest highest, and all others follow in category-then-text order.
                entries = entries.
                    OrderByDescending(Function(entry) ResolveRecentWeight(entry.CommandId)).
                    ThenBy(Function(entry) If(entry.Category, String.Empty)).
                    ThenBy(Function(entry) If(entry.Text, String.Empty)).
                    ToArray()
            End If

            ' The cap is applied after sorting, so the best-ranked entries are the ones kept.
            Dim limitedEntries = entries.Take(CommandPaletteTokens.MaxRenderedRows).ToArray()
            Dim rows As New List(Of PaletteRow)()
            ' A caller-supplied plan wins; otherwise the plan of the last paint, and a default
            ' plan if none exists yet.
            Dim layoutPlan = If(plan, _lastLayoutPlan)
            If layoutPlan Is Nothing Then
                layoutPlan = DRAVOLIOCommandPaletteLayoutPlan.Create(Nothing)
            End If
            ' Without bounds the rows serve only counting and index lookups: each gets an empty
            ' rectangle, the list starts at index 0, and every row is marked enabled without
            ' asking the registry.
            Dim resultsRect = If(withBounds,
                                 ResolveResultsRect(boundsPx, layoutPlan),
                                 SKRect.Empty)
            Dim rowY = resultsRect.Top
            Dim rowHeight = layoutPlan.RowHeightPx
            Dim rowGap = layoutPlan.RowGapPx
            ' With bounds, drawing starts at _topRowIndex clamped into the list; a top index of 12
            ' with 10 entries starts at 9.
            Dim startIndex = If(withBounds,
                                Math.Max(0, Math.Min(_topRowIndex, Math.Max(0, limitedEntries.Length - 1))),
                                0)

            For i = startIndex To limitedEntries.Length - 1
                Dim entry = limitedEntries(i)
                Dim isEnabled = True
                If withBounds Then
                    ' CanExecute is asked only for rows being laid out for drawing, once per drawn
                    ' row per paint.
                    isEnabled = _activeRegistry IsNot Nothing AndAlso
                                _activeRegistry.CanExecute(
                                    entry.CommandId,
                                    DRAVOLIOCommandBindingSurfaceKind.CommandPalette,
                                    ResolveSourceName(),
                                    Me)
                End If

                ' Each row's bottom is capped at the results area, so a row that only partly fits
                ' is kept with a shortened rectangle; the loop stops once the next row would start
                ' below the area.
                Dim rowRect = If(withBounds,
                                 New SKRect(resultsRect.Left, rowY, resultsRect.Right, Math.Min(rowY + rowHeight, resultsRect.Bottom)),
                                 SKRect.Empty)
                If Not withBounds OrElse rowRect.Bottom <= resultsRect.Bottom Then
                    ' Index is the absolute position i in the sorted list, not the position among
                    ' drawn rows, so it matches _selectedIndex directly.
                    rows.Add(New PaletteRow(i,
                                            entry,
                                            isEnabled,
                                            rowRect,
                                            CalculateQueryScore(entry, normalizedQuery),
                                            IsRecentCommand(entry.CommandId)))
                End If

                rowY += rowHeight + rowGap
                If withBounds AndAlso rowY > resultsRect.Bottom Then Exit For
            Next

            Return rows.ToArray()
        End Function

        Private Sub NormalizeViewportState(raiseSelectionChanged As Boolean)
            Dim allRows = BuildRows(SKRect.Empty)
            ' With no rows, selection and scroll are reset; SelectionChanged is raised only if
            ' something had been selected and the caller allows it.
            If allRows.Length = 0 Then
                Dim hadSelection = _selectedIndex <> -1
                _selectedIndex = -1
                _topRowIndex = 0
                If hadSelection AndAlso raiseSelectionChanged Then
                    RaiseSelectionChangedSafe()
                End If
                Return
            End If

            ' A missing selection is promoted to row 0 whenever rows exist, and an index past the
            ' end is pulled back to the last row.
            Dim resolvedIndex = _selectedIndex
            If resolvedIndex < 0 Then
                resolvedIndex = 0
            End If
            If resolvedIndex >= allRows.Length Then
                resolvedIndex = allRows.Length - 1
            End If

            Dim hasSelectionChanged = resolvedIndex <> _selectedIndex
            _selectedIndex = resolvedIndex
            ' Scrolls just enough to keep the selected row inside the visible window, using the
            ' row count of the last paint.
            _topRowIndex = EnsureVisibleIndex(_selectedIndex,
                                              _topRowIndex,
                                              allRows.Length,
                                              ResolveVisibleRowCount())
            If hasSelectionChanged AndAlso raiseSelectionChanged Then
                RaiseSelectionChangedSafe()
            End If
        End Sub

        Private Function HasScrollableRows() As Boolean
            ' True when the filtered, capped list has more rows than the last paint could show at
            ' once.
            Return BuildRows(SKRect.Empty).Length > ResolveVisibleRowCount()
        End Function

        Private Function ResolveVisibleRowCount() As Integer
            ' Before the first paint no geometry is known, so the cap itself is returned.
            If _lastBoundsPx.IsEmpty Then Return CommandPaletteTokens.MaxRenderedRows

            Dim plan = If(_lastLayoutPlan, DRAVOLIOCommandPaletteLayoutPlan.Create(Nothing))
            Dim resultsRect = ResolveResultsRect(_lastBoundsPx, plan)
            If resultsRect.Height <= 1.0F Then Return 1

            Dim rowHeight = plan.RowHeightPx
            Dim rowGap = plan.RowGapPx
            ' Each row needs its height plus one gap, and the last row needs no trailing gap: a
            ' 300 px results area with 44 px rows and 4 px gaps gives floor(304 / 48) = 6 rows,
            ' then clamped between 1 and MaxRenderedRows.
            Return Math.Max(1, Math.Min(CommandPaletteTokens.MaxRenderedRows, CInt(Math.Floor((resultsRect.Height + rowGap) / Math.Max(1.0F, rowHeight + rowGap)))))
        End Function

        Private Function ResolveMaxTopRowIndex() As Integer
            Dim rowCount = BuildRows(SKRect.Empty).Length
            ' Scrolling stops once the last row is in view: 20 rows with 6 visible allow top
            ' indices 0 through 14.
            Return Math.Max(0, rowCount - ResolveVisibleRowCount())
        End Function

        Private Function CanScrollRows(delta As Integer) As Boolean
            If delta = 0 OrElse Not HasScrollableRows() Then Return False

            Dim maxTopRowIndex = ResolveMaxTopRowIndex()
            If delta < 0 Then
                Return _topRowIndex < maxTopRowIndex
            End If

            If delta > 0 Then
                Return _topRowIndex > 0
            End If

            Return False
        End Function

        Private Shared Function EnsureVisibleIndex(index As Integer,
                                                   firstIndex As Integer,
                                                   count As Integer,
                                                   visibleCount As Integer) As Integer
            ' Returns the first visible index that shows index: with 20 rows and 6 visible, index
            ' 9 from top 0 gives 9 - 6 + 1 = 4, index 2 from top 4 gives 2, and the result never
            ' exceeds count - visibleCount.
            If count <= 0 OrElse visibleCount <= 0 Then Return 0

            Dim targetIndex = Math.Max(0, Math.Min(index, count - 1))
            Dim resolvedFirstIndex = Math.Max(0, firstIndex)
            Dim maxFirstIndex = Math.Max(0, count - visibleCount)

            If targetIndex < resolvedFirstIndex Then
                resolvedFirstIndex = targetIndex
            End If
            If targetIndex >= resolvedFirstIndex + visibleCount Then
                resolvedFirstIndex = targetIndex - visibleCount + 1
            End If
            If resolvedFirstIndex > maxFirstIndex Then
                resolvedFirstIndex = maxFirstIndex
            End If

            Return Math.Max(0, resolvedFirstIndex)
        End Function

        Private Shared Function MatchesQuery(entry As DRAVOLIOCommandCatalogEntry, queryText As String) As Boolean
            If entry Is Nothing Then Return False

            ' An empty or whitespace-only query matches every entry; any other entry must score
            ' above zero.
            Dim normalizedQuery = (If(queryText, String.Empty)).Trim()
            If normalizedQuery.Length = 0 Then Return True

            Return CalculateQueryScore(entry, normalizedQuery) > 0
        End Function

        Private Shared Function ContainsIgnoreCase(value As String, queryText As String) As Boolean
            Return (If(value, String.Empty)).IndexOf(queryText, StringComparison.OrdinalIgnoreCase) >= 0
        End Function

        Private Shared Function CalculateQueryScore(entry As DRAVOLIOCommandCatalogEntry, queryText As String) As Integer
            If entry Is Nothing Then Return 0

            Dim normalizedQuery = (If(queryText, String.Empty)).Trim()
            ' An empty query scores every entry 1000, which BuildRows stores as each row's Score
            ' when unfiltered.
            If normalizedQuery.Length = 0 Then Return 1000

            Dim score = 0
            ' The best of four fields counts, each with its own base weight: for query "op", text
            ' "Open File" scores 120 and id "file.open" scores 95 - 5 = 90, so the entry scores
            ' 120.
            score = Math.Max(score, ScoreText(entry.Text, normalizedQuery, 120))
            score = Math.Max(score, ScoreText(entry.CommandId, normalizedQuery, 95))
            score = Math.Max(score, ScoreText(entry.Category, normalizedQuery, 72))
            score = Math.Max(score, ScoreText(entry.Description, normalizedQuery, 56))
            Return score
        End Function

        Private Shared Function ScoreText(value As String, queryText As String, baseScore As Integer) As Integer
            Dim text = (If(value, String.Empty)).Trim()
            Dim needle = (If(queryText, String.Empty)).Trim()
            If text.Length = 0 OrElse needle.Length = 0 Then Return 0

            ' A case-insensitive substring hit scores the base weight minus its position, never
            ' below 1, so earlier hits rank higher.
            Dim exactIndex = text.IndexOf(needle, StringComparison.OrdinalIgnoreCase)
            If exactIndex >= 0 Then
                Return Math.Max(1, baseScore - exactIndex)
            End If

            Dim queryIndex = 0
            Dim firstMatch = -1
            For i = 0 To text.Length - 1
                ' Walks the text once, advancing through the needle each time its next character
                ' appears, comparing after invariant upper-casing; firstMatch records where the
                ' first needle character was found.
                If Char.ToUpperInvariant(text(i)) = Char.ToUpperInvariant(needle(queryIndex)) Then
                    If firstMatch < 0 Then firstMatch = i
                    queryIndex += 1
                    If queryIndex >= needle.Length Then
                        Exit For
                    End If
                End If
            Next

            ' Every needle character must appear in order; "of" in "Open File" matches O at 0 and
            ' F at 5 and scores 120 \ 2 - 0 = 60, always below a substring hit at the same
            ' position.
            If queryIndex < needle.Length Then Return 0
            Return Math.Max(1, (baseScore \ 2) - Math.Max(0, firstMatch))
        End Function

        Private Sub RecordRecentCommand(commandId As String)
            ' Existing copies are removed, the id goes to the front and the list is cut to eight,
            ' so executing the same command twice keeps one entry.
            Dim normalized = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
            If normalized.Length = 0 Then Return

            _recentCommandIds.RemoveAll(Function(value) String.Equals(value, normalized, StringComparison.OrdinalIgnoreCase))
            _recentCommandIds.Insert(0, normalized)
            If _recentCommandIds.Count > 8 Then
                _recentCommandIds.RemoveRange(8, _recentCommandIds.Count - 8)
            End If
        End Sub

        Private Function IsRecentCommand(commandId As String) As Boolean
            Return ResolveRecentWeight(commandId) > 0
        End Function

        Private Function ResolveRecentWeight(commandId As String) As Integer
            Dim normalized = DRAVOLIOCommandRegistry.NormalizeCommandId(commandId)
            If normalized.Length = 0 Then Return 0
            For i = 0 To _recentCommandIds.Count - 1
                If String.Equals(_recentCommandIds(i), normalized, StringComparison.OrdinalIgnoreCase) Then
                    ' Weight falls with age: with recent ids [c, b, a], c weighs 3, b 2, a 1, and
                    ' any other command 0.
                    Return _recentCommandIds.Count - i
                End If
            Next
            Return 0
        End Function

        Private Sub RefreshSelectionAfterCommandsChanged()
            ' Unlike NormalizeViewportState, which keeps the current index, this always moves the
            ' selection to the first row, or -1 when the list is empty, raising SelectionChanged
            ' only if the index changed.
            Dim nextSelection = ResolveFirstSelectableIndex(BuildRows(SKRect.Empty))
            Dim hasSelectionChanged = _selectedIndex <> nextSelection
            _selectedIndex = nextSelection
            NormalizeViewportState(raiseSelectionChanged:=False)
            If hasSelectionChanged Then
                RaiseSelectionChangedSafe()
            End If
        End Sub

        Private Shared Function ResolveFirstSelectableIndex(rows As PaletteRow()) As Integer
            ' Returns 0 for any non-empty list; rows built without bounds are all marked enabled,
            ' so none is skipped.
            If rows Is Nothing OrElse rows.Length = 0 Then Return -1
            Return 0
        End Function

        Private Sub MoveSelection(delta As Integer)
            Dim rows = BuildRows(SKRect.Empty)
            ' With no rows the selection is cleared through SelectIndex, which raises an event
            ' only if something was selected.
            If rows.Length = 0 Then
                SelectIndex(-1)
                Return
            End If
            Dim nextIndex = _selectedIndex
            ' From no selection any move lands on row 0 whatever the direction; otherwise the step
            ' is added and clamped to the list.
            If nextIndex < 0 Then
                nextIndex = 0
            Else
                nextIndex += delta
            End If
            If nextIndex < 0 Then nextIndex = 0
            If nextIndex >= rows.Length Then nextIndex = rows.Length - 1
            SelectIndex(nextIndex)
        End Sub

        Private Sub SelectIndex(index As Integer)
            Dim rows = BuildRows(SKRect.Empty)
            Dim nextIndex = index
            ' The index is clamped to -1 through the last row; an unchanged result returns early,
            ' so neither repaint nor event happens.
            If rows.Length = 0 Then nextIndex = -1
            If nextIndex < -1 Then nextIndex = -1
            If nextIndex >= rows.Length Then nextIndex = rows.Length - 1
            If _selectedIndex = nextIndex Then Return
            _selectedIndex = nextIndex
            ' Scrolls the new selection into view before repainting and raising SelectionChanged.
            NormalizeViewportState(raiseSelectionChanged:=False)
            InvalidateVisual()
            RaiseSelectionChangedSafe()
        End Sub

        Private Function ResolveRowIndexAt(ptPx As SKPoint) As Integer
            ' Uses rows from the last paint, so a row scrolled out of view since then cannot be
            ' hit, and the first containing row wins.
            If _lastRows Is Nothing Then Return -1

            For i = 0 To _lastRows.Length - 1
                Dim row = _lastRows(i)
                If row Is Nothing Then Continue For
                If row.BoundsPx.Contains(ptPx.X, ptPx.Y) Then
                    Return row.Index
                End If
            Next

            Return -1
        End Function

        Private Shared Function ResolveSearchRect(bounds As SKRect,
                                                  plan As DRAVOLIOCommandPaletteLayoutPlan) As SKRect
            ' A null plan is replaced by a default plan created for the call.
            Return If(plan, DRAVOLIOCommandPaletteLayoutPlan.Create(Nothing)).ResolveSearchRect(bounds)
        End Function

        Private Shared Function ResolveResultsRect(bounds As SKRect,
                                                   plan As DRAVOLIOCommandPaletteLayoutPlan) As SKRect
            Return If(plan, DRAVOLIOCommandPaletteLayoutPlan.Create(Nothing)).ResolveResultsRect(bounds)
        End Function

        Private Function ResolveSourceName() As String
            ' The trimmed control name identifies this palette to the registry; without one the
            ' class name is used.
            If Not String.IsNullOrWhiteSpace(Name) Then
                Return Name.Trim()
            End If

            Return NameOf(DRAVOLIOCommandPalette)
        End Function

        Private Function HasKeyboardFocusVisual() As Boolean
            Return HasKeyboardFocus
        End Function

        Private Shared Function NormalizeText(value As String, fallback As String) As String
            ' Trims both ends and falls back when empty, unlike NormalizeQuery, which keeps
            ' trailing whitespace so typed spaces stay in the query.
            Dim normalized = (If(value, String.Empty)).Trim()
            If normalized.Length = 0 Then
                Return If(fallback, String.Empty)
            End If

            Return normalized
        End Function

        Private Shared Function NormalizeQuery(value As String) As String
            Return (If(value, String.Empty)).TrimStart()
        End Function

        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            ' A null measure context still yields a usable size context through EnsureContext.
            If context Is Nothing Then
                Return DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If
            Return context.ToSizeContext()
        End Function

        Private Shared Function InsetHorizontal(rect As SKRect,
                                                amountPx As Single) As SKRect
            Return New SKRect(rect.Left + amountPx,
                              rect.Top,
                              rect.Right - amountPx,
                              rect.Bottom)
        End Function

        Private Shared Function ResolvePanelColor(ctx As JalriRexContext) As SKColor
            ' The card theme's surface is preferred over the general surface theme, with plain
            ' white when neither is available.
            If ctx IsNot Nothing AndAlso ctx.CardsTheme IsNot Nothing Then
                Return ctx.CardsTheme.Visuals.DefaultPalette.SurfaceMid
            End If
            If ctx IsNot Nothing AndAlso ctx.SurfaceTheme IsNot Nothing Then
                Return ctx.SurfaceTheme.SurfaceMid
            End If
            Return SKColors.White
        End Function

        Private Shared Function ResolveInputColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.InputTheme IsNot Nothing Then
                Return ctx.InputTheme.Surface.Mid
            End If
            Return SKColors.White
        End Function

        Private Shared Function ResolveTitleColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.PrimaryText
            End If
            Return Values.Color.Text.Primary
        End Function

        Private Shared Function ResolveMutedColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.TextColorTheme IsNot Nothing Then
                Return ctx.TextColorTheme.SecondaryText
            End If
            Return Values.Color.Text.Secondary
        End Function

        Private Shared Function ResolveAccentColor(ctx As JalriRexContext) As SKColor
            If ctx IsNot Nothing AndAlso ctx.BrandTheme IsNot Nothing Then
                Return ctx.BrandTheme.BrandPrimary
            End If
            Return SKColors.RoyalBlue
        End Function

        Private Sub RaiseSelectionChangedSafe()
            ' Handler exceptions are caught and passed to SwallowBoundary in the DiagnosticOnly
            ' category; the same pattern guards the other two events.
            Try
                RaiseEvent SelectionChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "DRAVOLIOCommandPalette.SelectionChanged",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     "RaiseSelectionChangedSafe")
            End Try
        End Sub

        Private Sub RaiseCommandExecutedSafe()
            Try
                RaiseEvent CommandExecuted(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "DRAVOLIOCommandPalette.CommandExecuted",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     "RaiseCommandExecutedSafe")
            End Try
        End Sub

        Private Sub RaiseCommandsChangedSafe()
            Try
                RaiseEvent CommandsChanged(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(ex,
                                                     "DRAVOLIOCommandPalette.CommandsChanged",
                                                     DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                                                     "RaiseCommandsChangedSafe")
            End Try
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' The local flag makes repeated Dispose calls return early, so the shadow painter is
            ' disposed at most once.
            If _disposedLocal Then Return
            _disposedLocal = True

            If disposing Then
                Me._shadowPainter.Dispose()
            End If

            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Snapshot of one entry as placed in a given paint or count; only BoundsPx can be changed
        ''' after construction.
        ''' </summary>
        Private NotInheritable Class PaletteRow
            Public Sub New(index As Integer,
                           entry As DRAVOLIOCommandCatalogEntry,
                           enabled As Boolean,
                           boundsPx As SKRect,
                           score As Integer,
                           isRecent As Boolean)
                Me.Index = index
                Me.Entry = entry
                Me.Enabled = enabled
                Me.BoundsPx = boundsPx
                Me.Score = score
                Me.IsRecent = isRecent
            End Sub

            Friend ReadOnly Property Index As Integer

            Friend ReadOnly Property Entry As DRAVOLIOCommandCatalogEntry

            Friend ReadOnly Property Enabled As Boolean

            Friend ReadOnly Property Score As Integer

            Friend ReadOnly Property IsRecent As Boolean

            Friend Property BoundsPx As SKRect

        End Class

    End Class

End Namespace
