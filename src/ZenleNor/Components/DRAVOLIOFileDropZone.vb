' A SkiaSharp-drawn drop zone control that keeps a list of file paths handed to it by the host,
' checks each one, and paints a dashed drop target with an upload icon, title, description,
' allowed-types line, browse button, status summary and a preview list of recent accepted and
' rejected rows. Paths enter through AcceptDroppedFiles, or through SetFiles, which clears first.
' Each path goes through TryAcceptFile, which either appends it to the accepted list with a row,
' or records a rejected row and the last rejection reason. Render calls DrawDropSurface, then
' DrawContent, then DrawRows, and keeps the drop, button and per-row close-box rectangles so the
' mouse handlers hit-test against what was last painted. Changes that can alter the measured
' height request a layout refresh, list changes raise FilesChanged, and browse clicks or
' Enter/Space raise BrowseRequested.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows.Forms
Imports ZenleNor.Architecture
Imports ZenleNor.Composition
Imports ZenleNor.Controls
Imports ZenleNor.Icons
Imports ZenleNor.Layout
Imports ZenleNor.General
Imports ZenleNor.Rendering
Imports ZenleNor.Theming
Imports ZenleNor.Values
Imports SkiaSharp

Namespace ZenleNor.Components
    ''' <summary>
    ''' Sealed layout participant that reports its own intrinsic size; its data lives in the path
    ''' and row lists below, and all geometry used for input is recomputed on each paint.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOFileDropZone
        Inherits DRAVOLIOControlBase
        Implements IMASLayoutParticipant
        Implements IMASIntrinsicSizeContract

        ''' <summary>
        ''' Shared by all instances and resolved once when the type is first initialized; the card
        ''' surface painter and both focus policies read it.
        ''' </summary>
        Private Shared ReadOnly _contract As DRAVOLIOResolvedComponentContract = DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOFileDropZone))
        Private ReadOnly _primitives As New DRAVOLIOVisualPrimitivesPainter()
        ''' <summary>
        ''' Authoritative list of accepted, normalized paths in acceptance order; its indices are
        ''' the file indices used by RemoveFileAt, the hover and pressed remove indices, and
        ''' FileDropRowHit.
        ''' </summary>
        Private ReadOnly _acceptedPaths As New List(Of String)()
        ''' <summary>
        ''' Display history of accepted and rejected attempts in arrival order, capped by TrimRows.
        ''' It is not index-aligned with _acceptedPaths: rejected rows interleave, and trimming
        ''' drops old rows without touching the accepted list.
        ''' </summary>
        Private ReadOnly _rows As New List(Of FileDropRow)()
        ''' <summary>
        ''' Close-box hit targets rebuilt on every paint; only accepted rows that were actually
        ''' drawn get an entry.
        ''' </summary>
        Private ReadOnly _rowHits As New List(Of FileDropRowHit)()
        ''' <summary>
        ''' Normalized extension filter consulted by TryAcceptFile; changing it does not re-check
        ''' files that were already accepted.
        ''' </summary>
        Private ReadOnly _allowedExtensions As New List(Of String)()

        Private _title As String = "Drop files here"
        Private _description As String = "Add application-owned files with AcceptDroppedFile(...) or open your own picker from BrowseRequested."
        Private _browseActionText As String = "Browse files"
        Private _multipleSelection As Boolean = True
        ''' <summary>
        ''' Empty means the latest attempt succeeded or the list was reset; any other value switches
        ''' the dashed border and the summary line to the rejected color.
        ''' </summary>
        Private _lastRejectedReason As String = String.Empty
        Private _hoverBrowse As Boolean
        Private _pressedBrowse As Boolean
        ''' <summary>
        ''' -1 means no close box is hovered or pressed; any other value is an index into
        ''' _acceptedPaths.
        ''' </summary>
        Private _hoverRemoveIndex As Integer = -1
        Private _pressedRemoveIndex As Integer = -1
        ''' <summary>
        ''' Pixel rectangles from the last paint that the mouse handlers hit-test against, so they
        ''' stay empty until the control has rendered once.
        ''' </summary>
        Private _browseRect As SKRect = SKRect.Empty
        Private _dropRect As SKRect = SKRect.Empty

        ''' <summary>
        ''' Runs title and description through the same normalization as the property setters, but
        ''' writes the fields directly, so no layout refresh or repaint is requested for a control
        ''' that is not shown yet.
        ''' </summary>
        Public Shared Function Create(Optional title As String = Nothing, Optional description As String = Nothing) As DRAVOLIOFileDropZone
            Dim zone As New DRAVOLIOFileDropZone()
            zone._title = DRAVOLIOFileDropZonePolicy.NormalizeTitle(title)
            zone._description = DRAVOLIOFileDropZonePolicy.NormalizeDescription(description)
            Return zone
        End Function

        ' The control intentionally does not call OpenFileDialog or touch the
        ' filesystem. Applications open whatever picker/dialog they own and then
        ' pass the selected paths into the drop zone.
        Public Event BrowseRequested As EventHandler
        ''' <summary>
        ''' Raised once per operation that changes the accepted list (a batch accept, a removal, a
        ''' clear or a single-select collapse), not once per file; handlers read AcceptedFiles for
        ''' the new state.
        ''' </summary>
        Public Event FilesChanged As EventHandler

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Normalizing before the ordinal comparison means that assigning a value which
                ' normalizes to the current title causes neither a layout request nor a repaint.
                Dim normalized As String = DRAVOLIOFileDropZonePolicy.NormalizeTitle(value)
                If Not String.Equals(_title, normalized, StringComparison.Ordinal) Then
                    _title = normalized
                    ' Title text counts as size-affecting, so layout is asked to re-measure before
                    ' the repaint; Description and BrowseActionText follow the same pattern.
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFileDropZone.Title")
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property Description As String
            Get
                Return _description
            End Get
            Set(value As String)
                Dim normalized As String = DRAVOLIOFileDropZonePolicy.NormalizeDescription(value)
                If Not String.Equals(_description, normalized, StringComparison.Ordinal) Then
                    _description = normalized
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFileDropZone.Description")
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property BrowseActionText As String
            Get
                Return _browseActionText
            End Get
            Set(value As String)
                Dim normalized As String = DRAVOLIOFileDropZonePolicy.NormalizeBrowseText(value)
                If Not String.Equals(_browseActionText, normalized, StringComparison.Ordinal) Then
                    _browseActionText = normalized
                    RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFileDropZone.BrowseActionText")
                    InvalidateVisual()
                End If
            End Set
        End Property

        Public Property MultipleSelection As Boolean
            Get
                Return _multipleSelection
            End Get
            Set(value As Boolean)
                ' Reassigning the current value returns at once, with no event and no repaint.
                If _multipleSelection = value Then Return
                _multipleSelection = value

                If Not value AndAlso _acceptedPaths.Count > 1 Then
                    ' Converting a multi-select zone to single-select keeps the
                    ' first accepted file and removes the rest. This mutation is
                    ' app-owned list state and still reports through FilesChanged.
                    Dim first As String = _acceptedPaths(0)
                    _acceptedPaths.Clear()
                    _acceptedPaths.Add(first)
                    ' The row history is rebuilt with only the kept file, so earlier rejected rows
                    ' and the rows of dropped files also leave the preview; clearing _rowHits
                    ' stops stale close boxes from being hit before the next paint.
                    _rows.Clear()
                    _rowHits.Clear()
                    _rows.Add(New FileDropRow(first, True, String.Empty))
                    ' The old indices could point past the shortened list, so hover and pressed
                    ' are reset rather than adjusted.
                    _hoverRemoveIndex = -1
                    _pressedRemoveIndex = -1
                    RaiseFilesChangedSafe()
                End If

                ' Runs in both directions; turning multi-select on changes no data and only
                ' repaints.
                InvalidateVisual()
            End Set
        End Property

        Public ReadOnly Property AcceptedFiles As IReadOnlyList(Of String)
            Get
                ' Each read returns a new read-only wrapper over the live list, not a copy, so
                ' later changes show through it; a caller that needs a snapshot must copy it.
                Return New ReadOnlyCollection(Of String)(_acceptedPaths)
            End Get
        End Property

        Public ReadOnly Property FileCount As Integer
            Get
                Return _acceptedPaths.Count
            End Get
        End Property

        Public ReadOnly Property RejectedFileCount As Integer
            Get
                ' Counts the rejected rows still held in the capped history, so every repeated
                ' attempt counts and rows dropped by TrimRows no longer do. Example: rows
                ' accepted, rejected, rejected, accepted give 2.
                Dim count As Integer = 0
                For Each row As FileDropRow In _rows
                    If Not row.Accepted Then
                        count += 1
                    End If
                Next
                Return count
            End Get
        End Property

        Public ReadOnly Property LastRejectedReason As String
            Get
                Return _lastRejectedReason
            End Get
        End Property

        Public ReadOnly Property AllowedExtensionsText As String
            Get
                ' Rebuilt from the current filter on every read; DrawContent reads it on each
                ' paint where the allowed-types line fits.
                Return DRAVOLIOFileDropZonePolicy.BuildAllowedExtensionsText(_allowedExtensions)
            End Get
        End Property

        Public Function SetAllowedExtensions(ParamArray extensions() As String) As DRAVOLIOFileDropZone
            ' Replaces the whole filter rather than appending. Only a repaint follows, with no
            ' layout request, because the measured size does not depend on the extensions.
            _allowedExtensions.Clear()
            _allowedExtensions.AddRange(DRAVOLIOFileDropZonePolicy.NormalizeExtensions(extensions))
            InvalidateVisual()
            Return Me
        End Function

        Public Function WithAllowedExtensions(ParamArray extensions() As String) As DRAVOLIOFileDropZone
            ' Fluent alias that forwards the same argument array.
            Return SetAllowedExtensions(extensions)
        End Function

        ' Public integration API for the host/file-drag pipeline. The
        ' component emits BrowseRequested but never infers that a filesystem
        ' dialog should open automatically.
        Public Function AcceptDroppedFile(path As String) As Boolean
            ' Wraps the single path in an array so it takes the batch route; returns True only
            ' when that path was accepted, and a rejected path still adds a row and repaints.
            Return AcceptDroppedFiles(New String() {path}) > 0
        End Function

        Public Function AcceptDroppedFiles(paths As IEnumerable(Of String)) As Integer
            ' A null sequence returns 0 before any state change or repaint.
            If paths Is Nothing Then Return 0

            Dim accepted As Integer = 0
            ' Captured before the loop because the measured height depends only on whether any row
            ' exists at all.
            Dim hadRows As Boolean = _rows.Count > 0
            For Each path As String In paths
                If TryAcceptFile(path) Then accepted += 1
            Next

            ' Any acceptance raises FilesChanged once and re-measures. When everything is rejected
            ' the accepted list is unchanged, but the first rejected row in an empty zone still
            ' switches the height to the with-files preset, so layout is refreshed in that case
            ' only. Example: empty zone, one disallowed file gives accepted 0, hadRows False, one
            ' row, so a refresh and no event.
            If accepted > 0 Then
                RaiseFilesChangedSafe()
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFileDropZone.AcceptDroppedFiles")
            ElseIf Not hadRows AndAlso _rows.Count > 0 Then
                RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFileDropZone.AcceptDroppedFiles")
            End If
            ' Repaints in every case, because a rejection reason, new rows or the border color may
            ' have changed even when nothing was accepted.
            InvalidateVisual()
            Return accepted
        End Function

        Public Function SetFiles(paths As IEnumerable(Of String)) As DRAVOLIOFileDropZone
            ' Captured before the reset so the transition from some rows to none can be detected
            ' after the reload.
            Dim hadRows As Boolean = _rows.Count > 0
            _acceptedPaths.Clear()
            _rows.Clear()
            _rowHits.Clear()
            ' The new list starts with no rejection showing, and the hover and pressed indices
            ' would otherwise refer to the old list.
            _lastRejectedReason = String.Empty
            _hoverRemoveIndex = -1
            _pressedRemoveIndex = -1
            ' FilesChanged comes only from this call, so it fires only when at least one new path
            ' is accepted; replacing the files with an empty or fully rejected set does not raise
            ' it.
            AcceptDroppedFiles(paths)
            ' AcceptDroppedFiles saw no rows when it started, so it cannot notice rows going from
            ' some to none; that case is re-measured here. Rows that stay present need no refresh
            ' because the height preset is unchanged.
            If hadRows AndAlso _rows.Count = 0 Then RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFileDropZone.SetFiles")
            Return Me
        End Function

        Public Function RemoveFileAt(index As Integer) As DRAVOLIOFileDropZone
            ' An out-of-range index is ignored: no event, no layout request, no repaint.
            If index < 0 OrElse index >= _acceptedPaths.Count Then Return Me
            Dim path As String = _acceptedPaths(index)
            _acceptedPaths.RemoveAt(index)
            ' Removes every accepted row whose path matches case-insensitively; rejected rows
            ' naming the same path, such as an earlier 'Already added' attempt, stay in the
            ' history.
            _rows.RemoveAll(Function(row) row.Accepted AndAlso String.Equals(row.Path, path, StringComparison.OrdinalIgnoreCase))
            ' Indices above the removed one have shifted, so hover and pressed are reset instead
            ' of adjusted.
            _hoverRemoveIndex = -1
            _pressedRemoveIndex = -1
            RaiseFilesChangedSafe()
            ' Re-measures every time, even when rows remain and the height preset stays the same.
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFileDropZone.RemoveFileAt")
            InvalidateVisual()
            Return Me
        End Function

        Public Function ClearFiles() As DRAVOLIOFileDropZone
            ' With nothing to clear there is no event and no repaint; when only rejected rows
            ' exist, the clear still raises FilesChanged although the accepted list was already
            ' empty.
            If _acceptedPaths.Count = 0 AndAlso _rows.Count = 0 Then Return Me
            _acceptedPaths.Clear()
            _rows.Clear()
            _rowHits.Clear()
            _lastRejectedReason = String.Empty
            _hoverRemoveIndex = -1
            _pressedRemoveIndex = -1
            RaiseFilesChangedSafe()
            RequestSizeLayoutRefreshForSizeAffectingChange("DRAVOLIOFileDropZone.ClearFiles")
            InvalidateVisual()
            Return Me
        End Function

        ''' <summary>
        ''' The fluent With methods assign through the public properties, so normalization, change
        ''' detection and layout requests apply exactly as for a direct assignment.
        ''' </summary>
        Public Function WithTitle(value As String) As DRAVOLIOFileDropZone
            Title = value
            Return Me
        End Function

        Public Function WithDescription(value As String) As DRAVOLIOFileDropZone
            Description = value
            Return Me
        End Function

        Public Function WithBrowseActionText(value As String) As DRAVOLIOFileDropZone
            BrowseActionText = value
            Return Me
        End Function

        Public Function WithMultipleSelection(value As Boolean) As DRAVOLIOFileDropZone
            MultipleSelection = value
            Return Me
        End Function

        Public Function WithSize(sizeIntent As DRAVOLIOSize) As DRAVOLIOFileDropZone
            SetSize(sizeIntent)
            Return Me
        End Function

        ''' <summary>
        ''' Preferred and minimum sizes each run the full intrinsic measure and keep one part of the
        ''' result.
        ''' </summary>
        Friend Overloads Function GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).DesiredSize
        End Function

        ''' <summary>
        ''' Explicit interface members forward to the Friend overloads so both entry points share
        ''' one measure.
        ''' </summary>
        Private Function IMASLayoutParticipant_GetPreferredLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetPreferredLayoutSize
            Return GetPreferredLayoutSize(context)
        End Function

        Friend Overloads Function GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), SizeIntent).MinSize
        End Function

        Private Function IMASLayoutParticipant_GetMinLayoutSize(context As DRAVOLIOLayoutMeasureContext) As SKSize Implements IMASLayoutParticipant.GetMinLayoutSize
            Return GetMinLayoutSize(context)
        End Function

        ''' <summary>
        ''' A null measure context becomes an unbounded available size with default density and a
        ''' scale of 1.0, so the control can be measured outside a layout pass.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As DRAVOLIOLayoutMeasureContext) As DRAVOLIOSizeContext
            If context Is Nothing Then
                Return New DRAVOLIOSizeContext(New SKSize(Single.PositiveInfinity, Single.PositiveInfinity), DRAVOLIOControlDensity.Default, 1.0F, Nothing)
            End If
            Return context.ToSizeContext()
        End Function

        Friend Overloads Function MeasureIntrinsicSize(context As DRAVOLIOSizeContext, intent As DRAVOLIOSize) As DRAVOLIOSizeResult Implements IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim safeContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Height has only two presets, one with no rows and one once any row exists, whatever
            ' the count; a longer list does not grow the control, and DrawRows caps what it shows
            ' to the layout's row capacity instead.
            Dim headerHeight As Single = If(_rows.Count > 0, FileDropZoneTokens.PreferredHeightWithFilesDip, FileDropZoneTokens.PreferredHeightDip)
            Dim minSize As New SKSize(FileDropZoneTokens.MinWidthDip, FileDropZoneTokens.MinHeightDip)
            ' Width is capped by a token while height stays unbounded, so a parent can stretch the
            ' zone vertically.
            Dim maxSize As New SKSize(FileDropZoneTokens.MaxWidthDip, Single.PositiveInfinity)
            ' The same token padding is applied on all four sides.
            Return DRAVOLIOSizeResolver.FromMeasured(
                New SKSize(FileDropZoneTokens.PreferredWidthDip, headerHeight),
                minSize,
                maxSize,
                intent,
                safeContext,
                True,
                False,
                New DRAVOLIOLayoutInset(FileDropZoneTokens.PaddingDip, FileDropZoneTokens.PaddingDip, FileDropZoneTokens.PaddingDip, FileDropZoneTokens.PaddingDip),
                DRAVOLIOLayoutInset.Empty,
                DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Protected Overrides Sub Render(canvas As SKCanvas, ctx As JalriRexContext, pixelBounds As SKRect)
            ' Nothing is drawn without a canvas or context, or when the bounds are one pixel or
            ' less in either direction.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim dpi As Single = PixelSnap.SafeDpi(ctx.Dpi)
            ' Snapping to whole device pixels can shrink the rectangle, so the size is checked
            ' again.
            Dim cardRect As SKRect = PixelSnap.SnapRect(pixelBounds, dpi)
            If cardRect.Width <= 1.0F OrElse cardRect.Height <= 1.0F Then Return

            ' Order matters: DrawDropSurface computes _dropRect, which DrawContent lays out inside
            ' and OnMouseDown tests against.
            _primitives.DrawCardSurface(canvas, ctx, cardRect, dpi, _contract, DRAVOLIOCardVisualStyle.Secondary)
            DrawDropSurface(canvas, ctx, cardRect, dpi)
            DrawContent(canvas, ctx, cardRect, dpi)
        End Sub

        Private Sub DrawDropSurface(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, dpi As Single)
            ' The drop target is inset 18 dip from each card edge; at a dpi factor of 1.5 that is
            ' 27 px.
            Dim margin As Single = 18.0F * dpi
            ' Stored before the size check, so even a too-small card leaves a rectangle here for
            ' DrawContent and OnMouseDown.
            _dropRect = PixelSnap.SnapRect(New SKRect(bounds.Left + margin, bounds.Top + margin, bounds.Right - margin, bounds.Bottom - margin), dpi)
            If _dropRect.Width <= 1.0F OrElse _dropRect.Height <= 1.0F Then Return

            Dim accentColor As SKColor = DRAVOLIOFileDropZonePolicy.ResolveAccentColor(ctx)
            Dim rejectedColor As SKColor = DRAVOLIOFileDropZonePolicy.ResolveRejectedColor(ctx)
            ' A pending rejection outranks hover: rejected color and alpha while
            ' _lastRejectedReason is non-empty, else the hover alpha while the browse button is
            ' hovered or pressed, else the resting alpha.
            Dim contourColor As SKColor = If(_lastRejectedReason.Length > 0, rejectedColor, accentColor)
            Dim contourAlpha As Byte = If(_lastRejectedReason.Length > 0, FileDropZoneTokens.BorderRejectedAlpha, If(_hoverBrowse OrElse _pressedBrowse, FileDropZoneTokens.BorderHoverAlpha, FileDropZoneTokens.BorderAlpha))
            ' The corner radius is 5.5% of the shorter side, clamped to 12–24 dip. Example at dpi
            ' 1: a 400×200 target gives 11, raised to 12; a 600×400 target gives 22, used as is.
            Dim radius As Single = Math.Min(_dropRect.Width, _dropRect.Height) * 0.055F
            radius = Math.Max(12.0F * dpi, Math.Min(24.0F * dpi, radius))

            ' The translucent halo fill goes down first so the dashed outline sits on top of it.
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accentColor.WithAlpha(FileDropZoneTokens.DropHaloAlpha)}
                canvas.DrawRoundRect(_dropRect, radius, radius, fill)
            End Using

            ' Dash and gap lengths scale with dpi and the stroke never goes below 1 px; the path
            ' effect and the paint are both disposed after the single draw.
            Using dash As SKPathEffect = SKPathEffect.CreateDash(New Single() {FileDropZoneTokens.DashLengthDip * dpi, FileDropZoneTokens.DashGapDip * dpi}, 0.0F), stroke As New SKPaint() With {
                .IsAntialias = True,
                .Style = SKPaintStyle.Stroke,
                .StrokeWidth = Math.Max(1.0F, FileDropZoneTokens.BorderStrokeDip * dpi),
                .Color = contourColor.WithAlpha(contourAlpha),
                .PathEffect = dash
            }
                canvas.DrawRoundRect(_dropRect, radius, radius, stroke)
            End Using
        End Sub

        Private Sub DrawContent(canvas As SKCanvas, ctx As JalriRexContext, bounds As SKRect, dpi As Single)
            If ctx.Typography Is Nothing OrElse _dropRect.IsEmpty Then Return

            ' Hit targets are rebuilt from scratch on each paint; if a return below skips
            ' DrawRows, no close box can be hit until rows are drawn again.
            _rowHits.Clear()
            ' The policy splits the drop target into a centered primary area and, when rows exist,
            ' a preview area with a row capacity.
            Dim layout As DRAVOLIOFileDropZonePolicy.FileDropZoneLayout = DRAVOLIOFileDropZonePolicy.ResolveLayout(_dropRect, _rows.Count, dpi)
            If layout.PrimaryRect.Width <= 1.0F OrElse layout.PrimaryRect.Height <= 1.0F Then Return

            Dim isRtl As Boolean = DRAVOLIOFileDropZonePolicy.ResolveRightToLeft()
            Dim accentColor As SKColor = DRAVOLIOFileDropZonePolicy.ResolveAccentColor(ctx)
            Dim textColor As SKColor = DRAVOLIOFileDropZonePolicy.ResolveTextColor(ctx)
            Dim mutedTextColor As SKColor = DRAVOLIOFileDropZonePolicy.ResolveMutedTextColor(ctx)
            Dim rejectedColor As SKColor = DRAVOLIOFileDropZonePolicy.ResolveRejectedColor(ctx)
            ' The button-style paint is needed to measure the browse caption; without it the whole
            ' content pass stops here.
            Dim buttonTextPaint As SKPaint = ctx.Typography.GetPaint(DRAVOLIOTypography.DRAVOLIOTextStyle.Button, textColor)
            If buttonTextPaint Is Nothing Then Return

            Dim gap As Single = If(layout.IsCompact, FileDropZoneTokens.CompactContentGapDip * dpi, FileDropZoneTokens.ContentGapDip * dpi)
            Dim uploadSize As Single = If(layout.IsCompact, FileDropZoneTokens.CompactIconSizeDip * dpi, FileDropZoneTokens.IconSizeDip * dpi)
            Dim titleHeight As Single = 22.0F * dpi
            ' Optional lines appear only when the primary area is big enough, in dip: the
            ' description at 122 tall, the allowed-types line at 162 tall and 360 wide, and the
            ' summary always without a preview but with one only at 176 tall.
            Dim descriptionHeight As Single = If(layout.PrimaryRect.Height >= 122.0F * dpi, 22.0F * dpi, 0.0F)
            Dim policyHeight As Single = If(layout.PrimaryRect.Height >= 162.0F * dpi AndAlso layout.PrimaryRect.Width >= 360.0F * dpi, 18.0F * dpi, 0.0F)
            Dim summaryHeight As Single = If(Not layout.HasPreview OrElse layout.PrimaryRect.Height >= 176.0F * dpi, 18.0F * dpi, 0.0F)
            Dim buttonHeight As Single = FileDropZoneTokens.ButtonHeightDip * dpi
            ' The group stacks icon, gap, title, optional lines, gap and button, plus a gap and
            ' the summary when shown; its total drives the vertical centering below.
            Dim groupHeight As Single = uploadSize + gap + titleHeight + descriptionHeight + policyHeight + gap + buttonHeight
            If summaryHeight > 0.0F Then groupHeight += gap + summaryHeight
            ' Centering with clamps: a group taller than the area is pinned to the top and
            ' overflows downward. Example: area 100–300 (mid 200), group 240 gives y = 80, raised
            ' to 100; then 100 + 240 > 300 gives max(100, 60) = 100.
            Dim y As Single = layout.PrimaryRect.MidY - (groupHeight * 0.5F)
            If y < layout.PrimaryRect.Top Then y = layout.PrimaryRect.Top
            If y + groupHeight > layout.PrimaryRect.Bottom Then y = Math.Max(layout.PrimaryRect.Top, layout.PrimaryRect.Bottom - groupHeight)

            Dim centerX As Single = layout.PrimaryRect.MidX
            Dim iconRect As New SKRect(centerX - (uploadSize * 0.5F), y, centerX + (uploadSize * 0.5F), y + uploadSize)
            DRAVOLIOIconPainter.Draw(canvas, PixelSnap.SnapRect(iconRect, dpi), dpi, DRAVOLIOIconKind.Upload, accentColor.WithAlpha(220), DRAVOLIOIconStyle.Outline, Nothing)
            y = iconRect.Bottom + gap

            ' Text lines are inset by 8% of the area width per side, but never by less than 8 dip.
            Dim horizontalInset As Single = Math.Max(8.0F * dpi, layout.PrimaryRect.Width * 0.08F)
            Dim textRect As New SKRect(layout.PrimaryRect.Left + horizontalInset, y, layout.PrimaryRect.Right - horizontalInset, y + titleHeight)
            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _title, textRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Title, textColor, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            y += titleHeight

            If descriptionHeight > 0.0F Then
                textRect = New SKRect(layout.PrimaryRect.Left + horizontalInset, y, layout.PrimaryRect.Right - horizontalInset, y + descriptionHeight)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _description, textRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Body, mutedTextColor, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
                y += descriptionHeight
            End If

            If policyHeight > 0.0F Then
                textRect = New SKRect(layout.PrimaryRect.Left + horizontalInset, y, layout.PrimaryRect.Right - horizontalInset, y + policyHeight)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, AllowedExtensionsText, textRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, mutedTextColor.WithAlpha(145), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
                y += policyHeight
            End If

            ' The button width follows the measured button text, so longer captions fit
            ' without clipping.
            y += gap
            Dim buttonWidth As Single = ResolveBrowseButtonWidth(buttonTextPaint, dpi)
            Dim buttonRect As New SKRect(centerX - (buttonWidth * 0.5F), y, centerX + (buttonWidth * 0.5F), y + buttonHeight)
            DrawBrowseButton(canvas, ctx, PixelSnap.SnapRect(buttonRect, dpi), dpi, buttonTextPaint)
            ' Continues from the snapped rectangle that DrawBrowseButton stored, so the summary
            ' sits under the button as actually drawn.
            y = _browseRect.Bottom

            If summaryHeight > 0.0F Then
                y += gap
                ' The summary is built from the accepted count and the last reason, and turns the
                ' rejected color while a reason is set.
                Dim summary As String = DRAVOLIOFileDropZonePolicy.BuildSummaryText(_acceptedPaths.Count, _lastRejectedReason)
                Dim summaryColor As SKColor = If(_lastRejectedReason.Length > 0, rejectedColor, mutedTextColor)
                textRect = New SKRect(layout.PrimaryRect.Left + horizontalInset, y, layout.PrimaryRect.Right - horizontalInset, y + summaryHeight)
                TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, summary, textRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Micro, summaryColor, TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
            End If

            If layout.HasPreview Then
                ' Preview rows are drawn last, in the area the policy reserved for them.
                DrawRows(canvas, ctx, layout.PreviewRect, layout.RowCapacity, dpi, isRtl)
            End If
        End Sub

        Private Function ResolveBrowseButtonWidth(buttonTextPaint As SKPaint, dpi As Single) As Single
            ' Width is the caption width plus 14 dip of padding per side, never under 108 dip.
            ' Example at dpi 1: a 60 px caption gives max(108, 88) = 108; a 120 px caption gives
            ' 148.
            Dim textWidth As Single = If(buttonTextPaint Is Nothing, 0.0F, buttonTextPaint.MeasureText(_browseActionText))
            Return Math.Max(108.0F * dpi, textWidth + (28.0F * dpi))
        End Function

        Private Sub DrawBrowseButton(canvas As SKCanvas, ctx As JalriRexContext, rect As SKRect, dpi As Single, buttonTextPaint As SKPaint)
            ' Stored even when the rectangle is too small to draw, so hit testing always matches
            ' the latest layout.
            _browseRect = rect
            If _browseRect.Width <= 1.0F OrElse _browseRect.Height <= 1.0F Then Return

            ' Pressed outranks hover when choosing the fill alpha.
            Dim alpha As Byte = FileDropZoneTokens.ButtonAlpha
            If _pressedBrowse Then
                alpha = FileDropZoneTokens.ButtonPressedAlpha
            ElseIf _hoverBrowse Then
                alpha = FileDropZoneTokens.ButtonHoverAlpha
            End If

            Dim accent As SKColor = DRAVOLIOFileDropZonePolicy.ResolveAccentColor(ctx)
            ' Uses the token radius but never more than half the height, so a short button becomes
            ' a pill rather than having overlapping corners.
            Dim radius As Single = Math.Min(_browseRect.Height * 0.5F, FileDropZoneTokens.ButtonRadiusDip * dpi)
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = accent.WithAlpha(alpha)}
                canvas.DrawRoundRect(_browseRect, radius, radius, fill)
            End Using
            Using stroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = accent.WithAlpha(90)}
                canvas.DrawRoundRect(_browseRect, radius, radius, stroke)
            End Using

            TypographyTextPrimitives.DrawSingleLineText(canvas, ctx, _browseActionText, _browseRect, dpi, DRAVOLIOTypography.DRAVOLIOTextStyle.Button, DRAVOLIOFileDropZonePolicy.ResolveTextColor(ctx), TypographyTextPrimitives.TextAlign.Center, False, Nothing, 0.6F, CByte(18), CByte(0), 0.75F, Nothing, Nothing)
        End Sub

        Private Sub DrawRows(canvas As SKCanvas, ctx As JalriRexContext, previewRect As SKRect, rowCapacity As Integer, dpi As Single, isRtl As Boolean)
            ' DrawContent already cleared _rowHits; clearing again keeps this method
            ' self-contained, so each early return below leaves no stale targets.
            _rowHits.Clear()
            If ctx.Typography Is Nothing OrElse _rows.Count = 0 OrElse rowCapacity <= 0 OrElse previewRect.IsEmpty Then Return

            Dim rowHeight As Single = FileDropZoneTokens.RowHeightDip * dpi
            Dim rowGap As Single = FileDropZoneTokens.RowGapDip * dpi
            ' At most rowCapacity of the newest rows are shown.
            Dim visibleCount As Integer = Math.Min(rowCapacity, _rows.Count)
            If visibleCount <= 0 Then Return

            Dim hiddenCount As Integer = Math.Max(0, _rows.Count - visibleCount)
            Dim y As Single = previewRect.Top
            ' When rows are hidden and at least two slots exist, the first slot becomes a '+N
            ' more' row, where N counts the hidden rows plus the slot given up. Example: capacity
            ' 4 and 10 rows give 6 hidden, the overflow row reads '+7 more', and rows 7–9 follow
            ' it. With capacity 1 there is no overflow row, only the newest row.
            If hiddenCount > 0 AndAlso visibleCount > 1 Then
                DrawOverflowRow(canvas, ctx, previewRect, y, hiddenCount + 1, dpi, isRtl)
                y += rowHeight + rowGap
                visibleCount -= 1
            End If

            ' The start index picks the newest visibleCount rows, drawn top to bottom in arrival
            ' order, so the newest is last.
            Dim start As Integer = Math.Max(0, _rows.Count - visibleCount)
            For i As Integer = 0 To visibleCount - 1
                Dim rowIndex As Integer = start + i
                If rowIndex < 0 OrElse rowIndex >= _rows.Count Then Continue For
                DrawFileRow(canvas, ctx, previewRect, y, _rows(rowIndex), dpi, isRtl)
                y += rowHeight + rowGap
                ' Stops once the next row would start more than one gap below the preview area.
                If y > previewRect.Bottom + rowGap Then Exit For
            Next
        End Sub

        Private Sub DrawOverflowRow(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            previewRect As SKRect,
            y As Single,
            hiddenCount As Integer,
            dpi As Single,
            isRtl As Boolean)
            ' Formatted with the invariant culture so the count reads the same whatever the
            ' current culture.
            Dim text As String = "+" & hiddenCount.ToString(CultureInfo.InvariantCulture) & " more"
            Dim rowRect As SKRect = PixelSnap.SnapRect(
                New SKRect(previewRect.Left, y, previewRect.Right, y + (FileDropZoneTokens.RowHeightDip * dpi)),
                dpi)
            ' The overflow row uses the muted tone and never shows a hover state.
            DrawPreviewRowSurface(canvas, rowRect, DRAVOLIOFileDropZonePolicy.ResolveMutedTextColor(ctx), dpi, hovered:=False)
            ' The text is inset by the row padding and aligned to the leading edge for the reading
            ' direction.
            Dim textRect As New SKRect(previewRect.Left + (FileDropZoneTokens.RowInsetDip * dpi), y, previewRect.Right - (FileDropZoneTokens.RowInsetDip * dpi), y + (FileDropZoneTokens.RowHeightDip * dpi))
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                text,
                textRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                DRAVOLIOFileDropZonePolicy.ResolveMutedTextColor(ctx),
                If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                False,
                Nothing,
                0.6F,
                CByte(18),
                CByte(0),
                0.75F,
                Nothing,
                Nothing)
        End Sub

        Private Sub DrawFileRow(
            canvas As SKCanvas,
            ctx As JalriRexContext,
            previewRect As SKRect,
            y As Single,
            row As FileDropRow,
            dpi As Single,
            isRtl As Boolean)
            Dim rowRect As SKRect = PixelSnap.SnapRect(
                New SKRect(previewRect.Left, y, previewRect.Right, y + (FileDropZoneTokens.RowHeightDip * dpi)),
                dpi)
            If rowRect.Width <= 1.0F OrElse rowRect.Height <= 1.0F Then Return

            Dim accent As SKColor = DRAVOLIOFileDropZonePolicy.ResolveAccentColor(ctx)
            Dim rejected As SKColor = DRAVOLIOFileDropZonePolicy.ResolveRejectedColor(ctx)
            Dim mutedText As SKColor = DRAVOLIOFileDropZonePolicy.ResolveMutedTextColor(ctx)
            Dim statusColor As SKColor = If(row.Accepted, accent, rejected)
            ' Only accepted rows get a file index, found by path lookup rather than row position
            ' because _rows and _acceptedPaths are not aligned; rejected rows get -1 and so no
            ' close box and no hit entry.
            Dim fileIndex As Integer = If(row.Accepted, FindAcceptedPathIndex(row.Path), -1)
            ' The row shows its hover fill while the pointer is over that file's close box.
            Dim hovered As Boolean = fileIndex >= 0 AndAlso fileIndex = _hoverRemoveIndex
            DrawPreviewRowSurface(canvas, rowRect, statusColor, dpi, hovered:=hovered)

            Dim horizontalPadding As Single = FileDropZoneTokens.RowInsetDip * dpi
            Dim statusIconSize As Single = FileDropZoneTokens.RowIconSizeDip * dpi
            Dim closeSize As Single = FileDropZoneTokens.RowCloseBoxDip * dpi
            Dim internalGap As Single = 8.0F * dpi
            ' The status icon sits at the leading edge, left in LTR and right in RTL, and the
            ' close box takes the opposite edge.
            Dim statusLeft As Single = If(isRtl, rowRect.Right - horizontalPadding - statusIconSize, rowRect.Left + horizontalPadding)
            Dim statusRect As New SKRect(statusLeft, rowRect.MidY - (statusIconSize * 0.5F), statusLeft + statusIconSize, rowRect.MidY + (statusIconSize * 0.5F))
            DRAVOLIOIconPainter.Draw(
                canvas,
                PixelSnap.SnapRect(statusRect, dpi),
                dpi,
                If(row.Accepted, DRAVOLIOIconKind.FileUpload, DRAVOLIOIconKind.DismissCircle),
                statusColor.WithAlpha(205),
                DRAVOLIOIconStyle.Outline,
                Nothing)

            Dim closeRect As SKRect = SKRect.Empty
            Dim textLeft As Single
            Dim textRight As Single
            ' In RTL the text runs from the close box, or the left padding when there is none, up
            ' to the status icon.
            If isRtl Then
                textRight = statusRect.Left - internalGap
                textLeft = rowRect.Left + horizontalPadding
                If fileIndex >= 0 Then
                    closeRect = PixelSnap.SnapRect(
                        New SKRect(rowRect.Left + horizontalPadding, rowRect.MidY - (closeSize * 0.5F), rowRect.Left + horizontalPadding + closeSize, rowRect.MidY + (closeSize * 0.5F)),
                        dpi)
                    textLeft = closeRect.Right + internalGap
                End If
            Else
                textLeft = statusRect.Right + internalGap
                textRight = rowRect.Right - horizontalPadding
                If fileIndex >= 0 Then
                    closeRect = PixelSnap.SnapRect(
                        New SKRect(rowRect.Right - horizontalPadding - closeSize, rowRect.MidY - (closeSize * 0.5F), rowRect.Right - horizontalPadding, rowRect.MidY + (closeSize * 0.5F)),
                        dpi)
                    textRight = closeRect.Left - internalGap
                End If
            End If

            If fileIndex >= 0 Then
                DrawCloseGlyph(canvas, closeRect, dpi, statusColor, fileIndex = _pressedRemoveIndex, hovered)
                ' Hit targets are added only for rows that were drawn, so files not shown in the
                ' preview cannot be removed by clicking.
                _rowHits.Add(New FileDropRowHit(fileIndex, rowRect, closeRect))
            End If

            Dim text As String = DRAVOLIOFileDropZonePolicy.FileName(row.Path)
            ' Rejected rows append their reason after a dash so the cause shows next to the file
            ' name.
            If Not row.Accepted AndAlso row.Reason.Length > 0 Then text &= " — " & row.Reason
            ' The right edge is clamped to the left edge, so a very narrow row gets an empty text
            ' rectangle rather than an inverted one.
            Dim textRect As New SKRect(textLeft, rowRect.Top, Math.Max(textLeft, textRight), rowRect.Bottom)
            TypographyTextPrimitives.DrawSingleLineText(
                canvas,
                ctx,
                text,
                textRect,
                dpi,
                DRAVOLIOTypography.DRAVOLIOTextStyle.Micro,
                If(row.Accepted, mutedText, rejected),
                If(isRtl, TypographyTextPrimitives.TextAlign.Right, TypographyTextPrimitives.TextAlign.Left),
                False,
                Nothing,
                0.6F,
                CByte(18),
                CByte(0),
                0.75F,
                Nothing,
                Nothing)
        End Sub

        ''' <summary>
        ''' Shared row background: a tinted fill, stronger when hovered, plus an outline of at least
        ''' 1 px in the same tone.
        ''' </summary>
        Private Shared Sub DrawPreviewRowSurface(canvas As SKCanvas, rowRect As SKRect, tone As SKColor, dpi As Single, hovered As Boolean)
            Dim radius As Single = FileDropZoneTokens.RowRadiusDip * dpi
            Dim alpha As Byte = If(hovered, FileDropZoneTokens.RowHoverFillAlpha, FileDropZoneTokens.RowFillAlpha)
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = tone.WithAlpha(alpha)}
                canvas.DrawRoundRect(rowRect, radius, radius, fill)
            End Using

            Using stroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, dpi), .Color = tone.WithAlpha(FileDropZoneTokens.RowStrokeAlpha)}
                canvas.DrawRoundRect(rowRect, radius, radius, stroke)
            End Using
        End Sub

        ''' <summary>
        ''' Draws the remove control as a filled circle with an X; boxes of one pixel or less are
        ''' skipped.
        ''' </summary>
        Private Shared Sub DrawCloseGlyph(canvas As SKCanvas, rect As SKRect, dpi As Single, tone As SKColor, pressed As Boolean, hovered As Boolean)
            If rect.Width <= 1.0F OrElse rect.Height <= 1.0F Then Return

            ' Pressed and hovered share the same stronger fill.
            Dim backgroundAlpha As Byte = If(pressed OrElse hovered, FileDropZoneTokens.CloseHoverFillAlpha, FileDropZoneTokens.CloseFillAlpha)
            Using fill As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Fill, .Color = tone.WithAlpha(backgroundAlpha)}
                canvas.DrawOval(rect, fill)
            End Using

            ' The X is inset 5.4 dip from each side of the box and drawn as two round-capped
            ' diagonals.
            Dim inset As Single = 5.4F * dpi
            Using stroke As New SKPaint() With {.IsAntialias = True, .Style = SKPaintStyle.Stroke, .StrokeWidth = Math.Max(1.0F, 1.15F * dpi), .StrokeCap = SKStrokeCap.Round, .Color = tone.WithAlpha(218)}
                canvas.DrawLine(rect.Left + inset, rect.Top + inset, rect.Right - inset, rect.Bottom - inset, stroke)
                canvas.DrawLine(rect.Right - inset, rect.Top + inset, rect.Left + inset, rect.Bottom - inset, stroke)
            End Using
        End Sub

        ''' <summary>
        ''' Recomputes both hover targets from the last-painted rectangles and repaints only when
        ''' either one changes.
        ''' </summary>
        Protected Overrides Sub OnMouseMove(ctx As JalriRexContext, ptPx As SKPoint)
            Dim hoverBrowse As Boolean = _browseRect.Contains(ptPx.X, ptPx.Y)
            Dim hoverRemove As Integer = HitTestRemoveIndex(ptPx)
            If hoverBrowse <> _hoverBrowse OrElse hoverRemove <> _hoverRemoveIndex Then
                _hoverBrowse = hoverBrowse
                _hoverRemoveIndex = hoverRemove
                InvalidateVisual()
            End If
        End Sub

        Protected Overrides Function OnMouseDown(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            ' Only the left button is handled; other buttons pass through unconsumed.
            If button <> CInt(MouseButtons.Left) Then Return False
            ' A close box takes priority over the browse button, and pressing one clears the
            ' pressed state of the other.
            _pressedRemoveIndex = HitTestRemoveIndex(ptPx)
            If _pressedRemoveIndex >= 0 Then
                _pressedBrowse = False
                InvalidateVisual()
                Return True
            End If
            _pressedBrowse = _browseRect.Contains(ptPx.X, ptPx.Y)
            If _pressedBrowse Then
                InvalidateVisual()
                Return True
            End If
            ' A press elsewhere inside the drop target is consumed but starts nothing; outside it
            ' the event is left unhandled.
            Return _dropRect.Contains(ptPx.X, ptPx.Y)
        End Function

        Protected Overrides Function OnMouseUp(ctx As JalriRexContext, ptPx As SKPoint, button As Integer) As Boolean
            If button <> CInt(MouseButtons.Left) Then Return False
            ' The pressed index is read and cleared before acting, so a later release cannot reuse
            ' it.
            Dim pressedRemoveIndex As Integer = _pressedRemoveIndex
            _pressedRemoveIndex = -1
            If pressedRemoveIndex >= 0 Then
                ' Removal happens only if the release lands on the same file's close box, so
                ' dragging off cancels it; the release is consumed either way.
                If HitTestRemoveIndex(ptPx) = pressedRemoveIndex Then RemoveFileAt(pressedRemoveIndex)
                InvalidateVisual()
                Return True
            End If

            Dim pressedBrowse As Boolean = _pressedBrowse
            _pressedBrowse = False
            If pressedBrowse AndAlso _browseRect.Contains(ptPx.X, ptPx.Y) Then
                ' The component owns only the browse-button click contract.
                ' The host decides which file picker that event should open.
                RaiseBrowseRequestedSafe()
                InvalidateVisual()
                Return True
            End If

            ' Released off the button after pressing it: no event, but the release is still
            ' consumed and the pressed look cleared.
            If pressedBrowse Then
                InvalidateVisual()
                Return True
            End If
            Return False
        End Function

        Protected Overrides Sub OnMouseLeave(ctx As JalriRexContext)
            ' Repaints only when some hover or pressed state was actually showing.
            If _hoverBrowse OrElse _pressedBrowse OrElse _hoverRemoveIndex >= 0 OrElse _pressedRemoveIndex >= 0 Then
                _hoverBrowse = False
                _pressedBrowse = False
                _hoverRemoveIndex = -1
                _pressedRemoveIndex = -1
                InvalidateVisual()
            End If
        End Sub

        ''' <summary>
        ''' Unlike a mouse leave, a cancel resets every state and repaints unconditionally.
        ''' </summary>
        Protected Overrides Sub OnMouseCancel(ctx As JalriRexContext)
            _hoverBrowse = False
            _pressedBrowse = False
            _hoverRemoveIndex = -1
            _pressedRemoveIndex = -1
            InvalidateVisual()
        End Sub

        ''' <summary>
        ''' Losing host focus drops the pressed states so a release that never arrives cannot leave
        ''' a button stuck down; hover is kept.
        ''' </summary>
        Protected Overrides Sub OnHostLostFocus(ctx As JalriRexContext)
            _pressedBrowse = False
            _pressedRemoveIndex = -1
            InvalidateVisual()
        End Sub

        Protected Overrides Function OnKeyDown(ctx As JalriRexContext, keyCode As Keys) As Boolean
            ' A disabled control leaves every key unhandled.
            If Not Enabled Then Return False
            Select Case keyCode
                ' Enter or Space raise BrowseRequested as a button click would; Delete or
                ' Backspace remove the most recently accepted file and stay unhandled when the
                ' list is empty.
                Case Keys.Enter, Keys.Space
                    RaiseBrowseRequestedSafe()
                    Return True
                Case Keys.Delete, Keys.Back
                    If _acceptedPaths.Count > 0 Then
                        RemoveFileAt(_acceptedPaths.Count - 1)
                        Return True
                    End If
            End Select
            Return False
        End Function

        Protected Overrides Function WantsKeyboardFocus() As Boolean
            ' Keyboard focus is decided by the composite focus policy from the shared contract,
            ' visibility and enabled state.
            Return DRAVOLIOCompositeContentFocusPolicy.CanReceiveKeyboardFocus(_contract, Me.Visible, Me.Enabled)
        End Function

        Protected Overrides Function WantsPointerFocus() As Boolean
            Return DRAVOLIOCompositeContentFocusPolicy.AllowsPointerFocusForCompositeContent(
                _contract,
                Me.Visible,
                Me.Enabled,
                False)
        End Function

        ''' <summary>
        ''' Searches the close boxes from the last paint and returns the _acceptedPaths index of the
        ''' first one containing the point, or -1.
        ''' </summary>
        Private Function HitTestRemoveIndex(point As SKPoint) As Integer
            If _rowHits.Count = 0 Then Return -1
            For Each hit As FileDropRowHit In _rowHits
                If hit Is Nothing OrElse hit.FileIndex < 0 Then Continue For
                If hit.CloseRect.Contains(point.X, point.Y) Then Return hit.FileIndex
            Next
            Return -1
        End Function

        Private Function FindAcceptedPathIndex(path As String) As Integer
            ' Normalizes the row path the same way TryAcceptFile did, then matches
            ' case-insensitively and returns the first match.
            Dim normalized As String = DRAVOLIOFileDropZonePolicy.NormalizeFilePath(path)
            If normalized.Length = 0 Then Return -1
            For i As Integer = 0 To _acceptedPaths.Count - 1
                If String.Equals(_acceptedPaths(i), normalized, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function

        Private Function TryAcceptFile(path As String) As Boolean
            ' Checks run in a fixed order and the first failing one names the rejection: empty
            ' path, single-select already filled, stored-file limit, duplicate, then extension.
            ' Example: in single-select with one file, dropping that same file again reports 'Only
            ' one file is allowed', not 'Already added'.
            Dim normalized As String = DRAVOLIOFileDropZonePolicy.NormalizeFilePath(path)
            If normalized.Length = 0 Then
                ' The raw path is passed on; when it normalizes to empty, RememberRejected labels
                ' the row 'Rejected file'.
                RememberRejected(path, "Empty path")
                Return False
            End If

            If Not _multipleSelection AndAlso _acceptedPaths.Count >= 1 Then
                RememberRejected(normalized, "Only one file is allowed")
                Return False
            End If

            If _acceptedPaths.Count >= FileDropZoneTokens.MaxStoredFiles Then
                RememberRejected(normalized, "File limit reached")
                Return False
            End If

            For Each existing As String In _acceptedPaths
                ' The comparison ignores case, so C:\A.txt and c:\a.txt count as the same file.
                If String.Equals(existing, normalized, StringComparison.OrdinalIgnoreCase) Then
                    ' Duplicate apply keeps one accepted entry and records the
                    ' duplicate attempt without reordering the visible file list.
                    RememberRejected(normalized, "Already added")
                    Return False
                End If
            Next

            If Not DRAVOLIOFileDropZonePolicy.IsExtensionAllowed(normalized, _allowedExtensions) Then
                RememberRejected(normalized, "File type not allowed")
                Return False
            End If

            ' A success clears the last rejection, so the border and summary return to the accent
            ' state; a rejection earlier in the same batch is forgotten if a later path succeeds.
            _acceptedPaths.Add(normalized)
            _rows.Add(New FileDropRow(normalized, True, String.Empty))
            _lastRejectedReason = String.Empty
            ' Trimming also runs on success, because every accepted file adds a row.
            TrimRows()
            Return True
        End Function

        Private Sub RememberRejected(path As String, reason As String)
            ' Rows keep the normalized path so labels and lookups match the accepted entries.
            Dim normalized As String = DRAVOLIOFileDropZonePolicy.NormalizeFilePath(path)
            If normalized.Length = 0 Then normalized = "Rejected file"
            ' A null reason is stored as empty, which counts as no pending rejection.
            _lastRejectedReason = If(reason, String.Empty)
            _rows.Add(New FileDropRow(normalized, False, _lastRejectedReason))
            TrimRows()
        End Sub

        Private Sub TrimRows()
            ' Keeps the newest 68 rows by dropping from the front; accepted paths are never
            ' removed here, so a file whose row is trimmed stays accepted but no longer appears in
            ' the preview.
            Const maxRows As Integer = 68
            While _rows.Count > maxRows
                _rows.RemoveAt(0)
            End While
        End Sub

        Private Sub RaiseBrowseRequestedSafe()
            ' Raised synchronously on the calling thread, from the mouse-up or key handler that
            ' triggered it.
            RaiseEvent BrowseRequested(Me, EventArgs.Empty)
        End Sub

        Private Sub RaiseFilesChangedSafe()
            RaiseEvent FilesChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Value type for one history entry; Reason is empty for accepted rows and holds the
        ''' rejection text otherwise.
        ''' </summary>
        Private Structure FileDropRow
            Friend Path As String
            Friend Accepted As Boolean
            Friend Reason As String

            Friend Sub New(rowPath As String, isAccepted As Boolean, rowReason As String)
                Me.Path = rowPath
                Me.Accepted = isAccepted
                ' A null reason becomes empty, so later Length checks never see Nothing.
                Me.Reason = If(rowReason, String.Empty)
            End Sub
        End Structure

        ''' <summary>
        ''' Per-paint hit record for one drawn accepted row: its index in _acceptedPaths, and its
        ''' row and close-box rectangles in pixels.
        ''' </summary>
        Private NotInheritable Class FileDropRowHit
            Friend ReadOnly Property FileIndex As Integer
            Friend ReadOnly Property RowRect As SKRect
            Friend ReadOnly Property CloseRect As SKRect

            Friend Sub New(hitFileIndex As Integer, hitRowRect As SKRect, hitCloseRect As SKRect)
                Me.FileIndex = hitFileIndex
                Me.RowRect = hitRowRect
                Me.CloseRect = hitCloseRect
            End Sub
        End Class

    End Class
End Namespace
