' Holds two independent types: a command palette layout plan that turns a responsive layout
' profile into fixed pixel metrics and section rectangles, and a drawer that shows a side panel
' through the root host's float runtime. The plan is built only through Create, which picks three
' clamped scale factors from the profile and multiplies design tokens by them; its Resolve methods
' then stack header, search box and results inside given bounds. The drawer keeps a float handle
' as its only record of being open, builds a float request on each open, and clears the handle
' either when it closes the float itself or when the runtime reports the close. Side and width are
' fixed into the request at open time, so changing them while open closes and reopens the float.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports SkiaSharp
Imports ZenleNor.Diagnostics
Imports ZenleNor.FloatRuntime
Imports ZenleNor.General
Imports ZenleNor.Host
Imports ZenleNor.Input
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Controls

    ''' <summary>
    ''' Immutable snapshot of palette metrics in device pixels plus flags for which header and row
    ''' parts to draw; a different profile needs a new plan from Create.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandPaletteLayoutPlan

        ''' <summary>
        ''' Shared by every plan. The dense and compact widths are both 420, so there is no band
        ''' between them.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            fullWidthDip:=520.0F,
            denseWidthDip:=420.0F,
            compactWidthDip:=420.0F,
            minimalWidthDip:=320.0F,
            fullHeightDip:=300.0F,
            denseHeightDip:=220.0F,
            compactHeightDip:=190.0F,
            minimalHeightDip:=126.0F)

        ''' <summary>
        ''' Every field below is written once in the constructor and only read afterwards through
        ''' the matching read-only property.
        ''' </summary>
        Private _ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Private _Dpi As Single
        Private _MetricDpi As Single
        Private _PaddingPx As Single
        Private _HeaderHeightPx As Single
        Private _HeaderSearchGapPx As Single
        Private _SearchHeightPx As Single
        Private _SearchResultsGapPx As Single
        Private _RowHeightPx As Single
        Private _RowGapPx As Single
        Private _RowPaddingHorizontalPx As Single
        Private _RowPaddingVerticalPx As Single
        Private _CategoryWidthPx As Single
        Private _ShortcutWidthPx As Single
        Private _CornerRadiusPx As Single
        Private _SearchRadiusPx As Single
        Private _RowRadiusPx As Single
        Private _StrokePx As Single
        Private _FocusStrokePx As Single
        Private _ShowHeader As Boolean
        Private _ShowMetadata As Boolean
        Private _ShowCategory As Boolean
        Private _ShowShortcut As Boolean
        Private _ShowDescription As Boolean
        Private _IsCollapsed As Boolean

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
            Get
                Return _ResponsiveProfile
            End Get
        End Property

        Friend ReadOnly Property Dpi As Single
            Get
                Return _Dpi
            End Get
        End Property

        Friend ReadOnly Property MetricDpi As Single
            Get
                Return _MetricDpi
            End Get
        End Property

        Friend ReadOnly Property PaddingPx As Single
            Get
                Return _PaddingPx
            End Get
        End Property

        Friend ReadOnly Property HeaderHeightPx As Single
            Get
                Return _HeaderHeightPx
            End Get
        End Property

        Friend ReadOnly Property HeaderSearchGapPx As Single
            Get
                Return _HeaderSearchGapPx
            End Get
        End Property

        Friend ReadOnly Property SearchHeightPx As Single
            Get
                Return _SearchHeightPx
            End Get
        End Property

        Friend ReadOnly Property SearchResultsGapPx As Single
            Get
                Return _SearchResultsGapPx
            End Get
        End Property

        Friend ReadOnly Property RowHeightPx As Single
            Get
                Return _RowHeightPx
            End Get
        End Property

        Friend ReadOnly Property RowGapPx As Single
            Get
                Return _RowGapPx
            End Get
        End Property

        Friend ReadOnly Property RowPaddingHorizontalPx As Single
            Get
                Return _RowPaddingHorizontalPx
            End Get
        End Property

        Friend ReadOnly Property RowPaddingVerticalPx As Single
            Get
                Return _RowPaddingVerticalPx
            End Get
        End Property

        Friend ReadOnly Property CategoryWidthPx As Single
            Get
                Return _CategoryWidthPx
            End Get
        End Property

        Friend ReadOnly Property ShortcutWidthPx As Single
            Get
                Return _ShortcutWidthPx
            End Get
        End Property

        Friend ReadOnly Property CornerRadiusPx As Single
            Get
                Return _CornerRadiusPx
            End Get
        End Property

        Friend ReadOnly Property SearchRadiusPx As Single
            Get
                Return _SearchRadiusPx
            End Get
        End Property

        Friend ReadOnly Property RowRadiusPx As Single
            Get
                Return _RowRadiusPx
            End Get
        End Property

        Friend ReadOnly Property StrokePx As Single
            Get
                Return _StrokePx
            End Get
        End Property

        Friend ReadOnly Property FocusStrokePx As Single
            Get
                Return _FocusStrokePx
            End Get
        End Property

        Friend ReadOnly Property ShowHeader As Boolean
            Get
                Return _ShowHeader
            End Get
        End Property

        Friend ReadOnly Property ShowMetadata As Boolean
            Get
                Return _ShowMetadata
            End Get
        End Property

        Friend ReadOnly Property ShowCategory As Boolean
            Get
                Return _ShowCategory
            End Get
        End Property

        Friend ReadOnly Property ShowShortcut As Boolean
            Get
                Return _ShowShortcut
            End Get
        End Property

        Friend ReadOnly Property ShowDescription As Boolean
            Get
                Return _ShowDescription
            End Get
        End Property

        Friend ReadOnly Property IsCollapsed As Boolean
            Get
                Return _IsCollapsed
            End Get
        End Property

        ''' <summary>
        ''' Reached only through Create. Spacing values are floored at 0 so they can vanish, while
        ''' heights, radii and strokes are floored at 1 so they never collapse to nothing.
        ''' </summary>
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                        paddingPx As Single,
                        headerHeightPx As Single,
                        headerSearchGapPx As Single,
                        searchHeightPx As Single,
                        searchResultsGapPx As Single,
                        rowHeightPx As Single,
                        rowGapPx As Single,
                        rowPaddingHorizontalPx As Single,
                        rowPaddingVerticalPx As Single,
                        categoryWidthPx As Single,
                        shortcutWidthPx As Single,
                        cornerRadiusPx As Single,
                        searchRadiusPx As Single,
                        rowRadiusPx As Single,
                        strokePx As Single,
                        focusStrokePx As Single,
                        showHeader As Boolean,
                        showMetadata As Boolean,
                        showCategory As Boolean,
                        showShortcut As Boolean,
                        showDescription As Boolean)
            ' A null profile is replaced by the fallback profile, so a plan and its DPI values are
            ' always available.
            Dim resolvedProfile = If(profile, CreateFallbackProfile())
            _ResponsiveProfile = resolvedProfile
            _Dpi = resolvedProfile.DpiScale
            ' Content scale is clamped before use; for example DpiScale 1.5 with ContentScale 2.0
            ' gives 1.5 × 1.28 = 1.92.
            _MetricDpi = resolvedProfile.DpiScale * ClampScale(resolvedProfile.ContentScale, 0.64F, 1.28F)
            _PaddingPx = Math.Max(0.0F, paddingPx)
            _HeaderHeightPx = Math.Max(0.0F, headerHeightPx)
            _HeaderSearchGapPx = Math.Max(0.0F, headerSearchGapPx)
            _SearchHeightPx = Math.Max(1.0F, searchHeightPx)
            _SearchResultsGapPx = Math.Max(0.0F, searchResultsGapPx)
            _RowHeightPx = Math.Max(1.0F, rowHeightPx)
            _RowGapPx = Math.Max(0.0F, rowGapPx)
            _RowPaddingHorizontalPx = Math.Max(0.0F, rowPaddingHorizontalPx)
            _RowPaddingVerticalPx = Math.Max(0.0F, rowPaddingVerticalPx)
            _CategoryWidthPx = Math.Max(0.0F, categoryWidthPx)
            _ShortcutWidthPx = Math.Max(0.0F, shortcutWidthPx)
            _CornerRadiusPx = Math.Max(1.0F, cornerRadiusPx)
            _SearchRadiusPx = Math.Max(1.0F, searchRadiusPx)
            _RowRadiusPx = Math.Max(1.0F, rowRadiusPx)
            _StrokePx = Math.Max(1.0F, strokePx)
            ' Reads the StrokePx property, which is valid only because the stroke field was
            ' assigned on the previous line; the focus stroke is therefore never thinner than the
            ' normal stroke.
            _FocusStrokePx = Math.Max(StrokePx, focusStrokePx)
            _ShowHeader = showHeader
            _ShowMetadata = showMetadata
            _ShowCategory = showCategory
            _ShowShortcut = showShortcut
            _ShowDescription = showDescription
            ' The collapsed flag comes from the profile mode, the same test Create uses to hide
            ' the header.
            _IsCollapsed = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
        End Sub

        ''' <summary>
        ''' Resolves a profile from the theme context, the available pixel bounds and the size
        ''' intent, always using the shared Thresholds, then builds the plan from it.
        ''' </summary>
        Friend Shared Function Create(ctx As JalriRexContext, availableBoundsPx As SKRect, sizeIntent As DRAVOLIOSize) As DRAVOLIOCommandPaletteLayoutPlan
            Return Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds))
        End Function

        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOCommandPaletteLayoutPlan
            Dim resolvedProfile = If(profile, CreateFallbackProfile())
            ' Each scale gets its own range, and non-finite or non-positive values become 1.0; for
            ' example a GapScale of 0.3 is raised to 0.52.
            Dim chromeScale = ClampScale(resolvedProfile.ChromeScale, 0.62F, 1.28F)
            Dim gapScale = ClampScale(resolvedProfile.GapScale, 0.52F, 1.24F)
            Dim contentScale = ClampScale(resolvedProfile.ContentScale, 0.62F, 1.3F)
            ' Collapsed mode caps all three scales further, so a chrome scale of 1.0 becomes 0.66
            ' and a content scale of 1.0 becomes 0.72, while smaller values pass unchanged.
            If resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
                chromeScale = Math.Min(chromeScale, 0.66F)
                gapScale = Math.Min(gapScale, 0.56F)
                contentScale = Math.Min(contentScale, 0.72F)
            End If
            ' Without a header, its height and the header to search gap are both passed as 0,
            ' which moves the search box up to directly below the padding.
            Dim showHeader = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            ' These flags depend on the declared order of DRAVOLIOResponsiveLayoutMode. Reordering
            ' its members changes which row parts are shown at each size. Metadata and shortcut
            ' need a mode up to Dense; category and description need one up to Compact.
            Dim showMetadata = resolvedProfile.Mode <= DRAVOLIOResponsiveLayoutMode.Dense
            Dim showCategory = resolvedProfile.Mode <= DRAVOLIOResponsiveLayoutMode.Compact
            Dim showShortcut = resolvedProfile.Mode <= DRAVOLIOResponsiveLayoutMode.Dense
            Dim showDescription = resolvedProfile.Mode <= DRAVOLIOResponsiveLayoutMode.Compact
            ' Each DIP token is multiplied by DpiScale and one scale: chrome for padding, box
            ' heights, radii and strokes; gap for spacing and row padding; content for the
            ' category and shortcut columns. Row height alone goes through the profile's
            ' ContentDipToPx.
            Return New DRAVOLIOCommandPaletteLayoutPlan(
                profile:=resolvedProfile,
                paddingPx:=Values.CommandPaletteTokens.PaddingDip * resolvedProfile.DpiScale * chromeScale,
                headerHeightPx:=If(showHeader, Values.CommandPaletteTokens.HeaderHeightDip * resolvedProfile.DpiScale * chromeScale, 0.0F),
                headerSearchGapPx:=If(showHeader, Values.CommandPaletteTokens.HeaderSearchGapDip * resolvedProfile.DpiScale * gapScale, 0.0F),
                searchHeightPx:=Values.CommandPaletteTokens.SearchHeightDip * resolvedProfile.DpiScale * chromeScale,
                searchResultsGapPx:=Values.CommandPaletteTokens.SearchResultsGapDip * resolvedProfile.DpiScale * gapScale,
                rowHeightPx:=resolvedProfile.ContentDipToPx(Values.CommandPaletteTokens.RowHeightDip),
                rowGapPx:=Values.CommandPaletteTokens.RowGapDip * resolvedProfile.DpiScale * gapScale,
                rowPaddingHorizontalPx:=Values.CommandPaletteTokens.RowPaddingHorizontalDip * resolvedProfile.DpiScale * gapScale,
                rowPaddingVerticalPx:=Values.CommandPaletteTokens.RowPaddingVerticalDip * resolvedProfile.DpiScale * gapScale,
                categoryWidthPx:=Values.CommandPaletteTokens.CategoryWidthDip * resolvedProfile.DpiScale * contentScale,
                shortcutWidthPx:=Values.CommandPaletteTokens.ShortcutWidthDip * resolvedProfile.DpiScale * contentScale,
                cornerRadiusPx:=Values.CommandPaletteTokens.CornerRadiusDip * resolvedProfile.DpiScale * chromeScale,
                searchRadiusPx:=Values.CommandPaletteTokens.SearchRadiusDip * resolvedProfile.DpiScale * chromeScale,
                rowRadiusPx:=Values.CommandPaletteTokens.RowRadiusDip * resolvedProfile.DpiScale * chromeScale,
                strokePx:=Values.CommandPaletteTokens.StrokeDip * resolvedProfile.DpiScale * chromeScale,
                focusStrokePx:=Values.CommandPaletteTokens.FocusStrokeDip * resolvedProfile.DpiScale * chromeScale,
                showHeader:=showHeader,
                showMetadata:=showMetadata,
                showCategory:=showCategory,
                showShortcut:=showShortcut,
                showDescription:=showDescription)
        End Function

        ''' <summary>
        ''' The header spans the width inside the padding on both sides; when hidden an empty rect
        ''' is returned instead of a zero-height strip.
        ''' </summary>
        Friend Function ResolveHeaderRect(bounds As SKRect) As SKRect
            If Not ShowHeader Then Return SKRect.Empty
            Return New SKRect(
                bounds.Left + PaddingPx,
                bounds.Top + PaddingPx,
                bounds.Right - PaddingPx,
                bounds.Top + PaddingPx + HeaderHeightPx)
        End Function

        ''' <summary>
        ''' The search box stacks below padding, header and gap; all three are added even when the
        ''' header is hidden, because the plan stores that header height and gap as 0.
        ''' </summary>
        Friend Function ResolveSearchRect(bounds As SKRect) As SKRect
            Dim top = bounds.Top + PaddingPx + HeaderHeightPx + HeaderSearchGapPx
            Return New SKRect(
                bounds.Left + PaddingPx,
                top,
                bounds.Right - PaddingPx,
                top + SearchHeightPx)
        End Function

        ''' <summary>
        ''' Results take all space from below the search gap down to the bottom padding. For
        ''' example, with bounds 0,0,400,300, padding 12, header 40, gaps 8 and search 36, search
        ''' runs from 60 to 96 and results from 104 to 288.
        ''' </summary>
        Friend Function ResolveResultsRect(bounds As SKRect) As SKRect
            Dim searchRect = ResolveSearchRect(bounds)
            Return New SKRect(
                bounds.Left + PaddingPx,
                searchRect.Bottom + SearchResultsGapPx,
                bounds.Right - PaddingPx,
                bounds.Bottom - PaddingPx)
        End Function

        ''' <summary>
        ''' Built from an empty logical size and the default size intent with the same shared
        ''' Thresholds, so a missing profile still yields a resolved profile.
        ''' </summary>
        Private Shared Function CreateFallbackProfile() As DRAVOLIOResponsiveLayoutProfile
            Return DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                DRAVOLIOSizeLayoutIntegrationContext.Empty,
                SKSize.Empty,
                DRAVOLIOSize.Default,
                Thresholds)
        End Function

        ''' <summary>
        ''' Returns 1.0 for NaN, infinity, zero or negative input, otherwise clamps into the range;
        ''' for example 0.3 with range 0.64 to 1.28 gives 0.64.
        ''' </summary>
        Private Shared Function ClampScale(value As Single, minimum As Single, maximum As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return Math.Min(maximum, Math.Max(minimum, value))
        End Function

    End Class

    ''' <summary>
    ''' Shows a single side panel as a float on the root host. Settings can be changed at any time;
    ''' dismiss options go straight to the live float content, while side and width trigger a close
    ''' and reopen when open.
    ''' </summary>
    Public NotInheritable Class DRAVOLIODrawer
        Implements IDisposable

        ''' <summary>
        ''' Required by the constructor and used for the float runtime, theme context, viewport and
        ''' redraw requests.
        ''' </summary>
        Private ReadOnly _rootHost As DRAVOLIOSkiaRootHost
        ''' <summary>
        ''' Created once in the constructor and reused across every open; only its wrapping float
        ''' content is rebuilt.
        ''' </summary>
        Private ReadOnly _panel As DRAVOLIOSidePanel
        Private _title As String = String.Empty
        Private _side As DRAVOLIODrawerSide = DRAVOLIODrawerSide.Right
        Private _widthDip As Single = 360.0F
        Private _closeOnOutsidePointer As Boolean = True
        Private _swallowOutsidePointer As Boolean = True
        Private _closeOnEscape As Boolean = True
        ''' <summary>
        ''' Sent as the owner of every float request this drawer makes; every drawer instance uses
        ''' the same value.
        ''' </summary>
        Private _ownerKey As String = "DRAVOLIO.Drawer"
        ''' <summary>
        ''' Non-null only while a float is believed open; OpenCore sets it and CloseCore, the
        ''' OnClosed callback and Dispose clear it.
        ''' </summary>
        Private _handle As DRAVOLIOFloatHandle
        ''' <summary>
        ''' Replaced by a new content object at every open; null until the first open and again
        ''' after Dispose.
        ''' </summary>
        Private _content As DRAVOLIOFloatControlsContent
        Private _disposed As Boolean

        Public Event Opened As EventHandler
        Public Event Closed As EventHandler

        ''' <summary>
        ''' The title is normalized before the panel is created with it, and the panel's close
        ''' request is wired so the panel can close the drawer.
        ''' </summary>
        Friend Sub New(rootHost As DRAVOLIOSkiaRootHost, Optional title As String = Nothing)
            If rootHost Is Nothing Then
                Throw New ArgumentNullException(NameOf(rootHost))
            End If
            _rootHost = rootHost
            _title = DRAVOLIODrawerFloatPolicy.NormalizeTitle(title)
            _panel = DRAVOLIOSidePanel.Create(_title)
            AddHandler _panel.CloseRequested, AddressOf OnPanelCloseRequested
        End Sub

        Public ReadOnly Property Panel As DRAVOLIOSidePanel
            Get
                Return _panel
            End Get
        End Property

        Public Property Title As String
            Get
                Return _title
            End Get
            Set(value As String)
                ' Comparison is ordinal on the normalized value, so input that normalizes to the
                ' current title causes no update or redraw; a title change never reopens the
                ' float.
                Dim normalized = DRAVOLIODrawerFloatPolicy.NormalizeTitle(value)
                If String.Equals(_title, normalized, StringComparison.Ordinal) Then Return
                _title = normalized
                _panel.Title = normalized
                RequestInvalidate()
            End Set
        End Property

        Public Property Side As DRAVOLIODrawerSide
            Get
                Return _side
            End Get
            Set(value As DRAVOLIODrawerSide)
                ' When closed the new side is only stored and applied at the next Open, since
                ' placement is read when the request is built.
                Dim normalized = DRAVOLIODrawerFloatPolicy.NormalizeSide(value)
                If _side = normalized Then Return
                _side = normalized
                If IsOpen Then Reopen()
            End Set
        End Property

        Public Property Width As Single
            Get
                Return _widthDip
            End Get
            Set(value As Single)
                ' Changes below 0.001 DIP are ignored after normalization, which avoids a reopen
                ' for rounding noise.
                Dim normalized = DRAVOLIODrawerFloatPolicy.NormalizeWidth(value)
                If Math.Abs(_widthDip - normalized) < 0.001F Then Return
                _widthDip = normalized
                If IsOpen Then Reopen()
            End Set
        End Property

        Public Property CloseOnOutsidePointer As Boolean
            Get
                Return _closeOnOutsidePointer
            End Get
            Set(value As Boolean)
                If _closeOnOutsidePointer = value Then Return
                _closeOnOutsidePointer = value
                ' Pushed to the live content if one exists; EnsureContent also copies the stored
                ' value into each new content at open.
                If _content IsNot Nothing Then _content.CloseOnOutsidePointer = value
            End Set
        End Property

        Public Property SwallowOutsidePointer As Boolean
            Get
                Return _swallowOutsidePointer
            End Get
            Set(value As Boolean)
                If _swallowOutsidePointer = value Then Return
                _swallowOutsidePointer = value
                If _content IsNot Nothing Then _content.SwallowOutsidePointer = value
            End Set
        End Property

        Public Property CloseOnEscape As Boolean
            Get
                Return _closeOnEscape
            End Get
            Set(value As Boolean)
                If _closeOnEscape = value Then Return
                _closeOnEscape = value
                If _content IsNot Nothing Then _content.CloseOnEscape = value
            End Set
        End Property

        Public ReadOnly Property IsOpen As Boolean
            Get
                ' A disposed drawer or a missing handle reports closed without asking the runtime;
                ' a runtime failure is logged and also reads as closed.
                If _disposed OrElse _handle Is Nothing Then Return False
                Try
                    Return _rootHost.FloatRuntimeCore.IsOpen(_handle)
                Catch ex As Exception
                    DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                        ex,
                        "DRAVOLIODrawer.IsOpen",
                        "IsOpen",
                        "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\Drawer\DRAVOLIODrawer.vb",
                        145)
                    Return False
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Throws only when disposed. Opening while already open, or when the viewport is too
        ''' small, returns silently, so callers cannot assume Opened will fire.
        ''' </summary>
        Public Function Open() As DRAVOLIODrawer
            If _disposed Then Throw New ObjectDisposedException(NameOf(DRAVOLIODrawer))
            OpenCore()
            Return Me
        End Function

        ''' <summary>
        ''' Unlike Open this does not check disposal; with no handle it does nothing and still
        ''' returns Me for chaining.
        ''' </summary>
        Public Function Close() As DRAVOLIODrawer
            CloseCore(DRAVOLIOFloatCloseReason.Programmatic)
            Return Me
        End Function

        ''' <summary>
        ''' After Dispose, IsOpen is false, so Toggle goes to Open and throws
        ''' ObjectDisposedException.
        ''' </summary>
        Public Function Toggle() As DRAVOLIODrawer
            If IsOpen Then
                Close()
            Else
                Open()
            End If
            Return Me
        End Function

        ''' <summary>
        ''' Forwards to the panel, so controls added while open or closed live in the same panel
        ''' across reopens.
        ''' </summary>
        Public Function Add(control As DRAVOLIOControlBase) As DRAVOLIODrawer
            _panel.Add(control)
            Return Me
        End Function

        Public Function Add(control As DRAVOLIOControlBase, relativeContentBounds As SKRect) As DRAVOLIODrawer
            _panel.Add(control, relativeContentBounds)
            Return Me
        End Function

        Public Function Remove(control As DRAVOLIOControlBase) As DRAVOLIODrawer
            _panel.Remove(control)
            Return Me
        End Function

        Public Function Clear() As DRAVOLIODrawer
            _panel.Clear()
            Return Me
        End Function

        Public Function WithTitle(value As String) As DRAVOLIODrawer
            Title = value
            Return Me
        End Function

        Public Function WithSide(value As DRAVOLIODrawerSide) As DRAVOLIODrawer
            Side = value
            Return Me
        End Function

        Public Function WithWidth(value As Single) As DRAVOLIODrawer
            Width = value
            Return Me
        End Function

        ''' <summary>
        ''' Goes through the three property setters, so each value reaches the live content when one
        ''' exists.
        ''' </summary>
        Public Function WithDismissPolicy(closeOnOutsidePointer As Boolean,
                                          closeOnEscape As Boolean,
                                          Optional swallowOutsidePointer As Boolean = True) As DRAVOLIODrawer
            Me.CloseOnOutsidePointer = closeOnOutsidePointer
            Me.CloseOnEscape = closeOnEscape
            Me.SwallowOutsidePointer = swallowOutsidePointer
            Return Me
        End Function

        ''' <summary>
        ''' Builds fresh content, measures the viewport, sizes the float and asks the runtime to
        ''' show it; the handle returned by Show is the one kept.
        ''' </summary>
        Private Sub OpenCore()
            ' Guard against double open; a second Open while open returns here before any new
            ' content is created.
            If _rootHost Is Nothing OrElse IsOpen Then Return
            EnsureContent()
            Dim availableBounds = ResolveAvailableBoundsPx()
            ' A viewport of 1 px or less in either direction aborts with no handle and no Opened
            ' event.
            If availableBounds.Width <= 1.0F OrElse availableBounds.Height <= 1.0F Then Return
            Dim dpi = ResolveDpi()
            ' Width is the DIP width times DPI, capped by the viewport width; for example 360 DIP
            ' at DPI 1.5 gives 540 px, cut to 500 px on a 500 px wide viewport.
            Dim widthPx = Math.Min(_widthDip * dpi, Math.Max(1.0F, availableBounds.Width))
            ' Starts at the origin with full viewport height; the drawer presentation built from
            ' the side's placement is passed alongside it.
            Dim initialBounds As New SKRect(0.0F, 0.0F, widthPx, availableBounds.Height)
            Dim request As New DRAVOLIOFloatRequest() With {
                .FloatKey = "DRAVOLIO.Drawer",
                .Content = _content,
                .OwnerKey = _ownerKey,
                .RequestedPresentation = DRAVOLIOFloatPresentationProfiles.Drawer(ResolveFloatPlacement()),
                .ShowPolicy = DRAVOLIOFloatShowPolicy.CloseSameOwnerThenShow,
                .Shield = DRAVOLIOFloatShieldOptions.None,
                .AvailableBoundsPx = availableBounds,
                .InitialBoundsPx = initialBounds,
                .OnOpened = Sub(handle As DRAVOLIOFloatHandle)
                                ' A null handle from the callback does not overwrite the handle
                                ' already stored from Show.
                                If handle IsNot Nothing Then _handle = handle
                                RaiseOpenedSafe()
                            End Sub,
                .OnClosed = Sub(args As DRAVOLIOFloatClosedEventArgs)
                                ' Runtime-initiated closes, such as outside pointer or Escape
                                ' dismissal, reach the drawer only here, which is what makes
                                ' IsOpen false again.
                                _handle = Nothing
                                RaiseClosedSafe()
                            End Sub
            }

            Try
                _handle = _rootHost.FloatRuntimeCore.Show(request)
            Catch ex As Exception
                ' A failed show leaves the drawer closed and logs the error instead of throwing to
                ' the caller.
                _handle = Nothing
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIODrawer.Open",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "OpenCore",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\Drawer\DRAVOLIODrawer.vb",
                    257)
            End Try
            ' Redraw is requested even when Show failed, so the surface reflects whatever state
            ' resulted.
            RequestInvalidate()
        End Sub

        Private Sub CloseCore(reason As DRAVOLIOFloatCloseReason)
            If _handle Is Nothing OrElse _rootHost Is Nothing Then Return
            ' The handle is taken and cleared before calling the runtime, so a re-entrant close or
            ' the OnClosed callback finds nothing left to close.
            Dim handle = _handle
            _handle = Nothing
            Try
                _rootHost.FloatRuntimeCore.Close(handle, reason)
            Catch ex As Exception
                ' Close failures are logged only; the handle stays cleared, so the drawer treats
                ' itself as closed either way.
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIODrawer.Close",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "CloseCore",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\Drawer\DRAVOLIODrawer.vb",
                    272)
            End Try
            RequestInvalidate()
        End Sub

        ''' <summary>
        ''' Applies side or width changes by closing with a programmatic reason and opening again;
        ''' OpenCore proceeds because CloseCore already cleared the handle.
        ''' </summary>
        Private Sub Reopen()
            If Not IsOpen Then Return
            CloseCore(DRAVOLIOFloatCloseReason.Programmatic)
            OpenCore()
        End Sub

        ''' <summary>
        ''' Rebuilds the float content on every open and adds the same panel to it, with pointer and
        ''' keyboard input enabled, text input off and the current dismiss settings copied in.
        ''' </summary>
        Private Sub EnsureContent()
            _panel.Title = _title
            _panel.WithSize(DRAVOLIOSize.FillWidth)
            _content = New DRAVOLIOFloatControlsContent(
                "DRAVOLIO.Drawer.SidePanelContent",
                _rootHost.ThemeHostCore,
                AddressOf RequestInvalidate)
            _content.AcceptsPointerInput = True
            _content.AcceptsKeyboardInput = True
            _content.AcceptsTextInput = False
            _content.CloseOnOutsidePointer = _closeOnOutsidePointer
            _content.SwallowOutsidePointer = _swallowOutsidePointer
            _content.CloseOnEscape = _closeOnEscape
            _content.Add(_panel)
        End Sub

        ''' <summary>
        ''' Maps the stored side to a float placement through the shared drawer policy.
        ''' </summary>
        Private Function ResolveFloatPlacement() As DRAVOLIOFloatPlacement
            Return DRAVOLIODrawerFloatPolicy.ResolveFloatPlacement(_side)
        End Function

        ''' <summary>
        ''' Returns the surface viewport only when both sides exceed 1 px; any other result or
        ''' failure yields an empty rect, which OpenCore rejects.
        ''' </summary>
        Private Function ResolveAvailableBoundsPx() As SKRect
            Try
                Dim bounds = _rootHost.GetSurfaceViewportPx(0.0F)
                If bounds.Width > 1.0F AndAlso bounds.Height > 1.0F Then Return bounds
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex,
                    "DRAVOLIODrawer.AvailableBounds",
                    "ResolveAvailableBoundsPx",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\Drawer\DRAVOLIODrawer.vb",
                    316)
            End Try
            Return SKRect.Empty
        End Function

        ''' <summary>
        ''' Uses the theme context's DPI passed through PixelSnap.SafeDpi, falling back to 1.0 when
        ''' no context exists or reading it fails.
        ''' </summary>
        Private Function ResolveDpi() As Single
            Try
                Dim ctx = _rootHost.ThemeHostCore.TryGetContext()
                If ctx IsNot Nothing Then Return PixelSnap.SafeDpi(ctx.Dpi)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowDiagnosticOnly(
                    ex,
                    "DRAVOLIODrawer.Dpi",
                    "ResolveDpi",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\Drawer\DRAVOLIODrawer.vb",
                    327)
            End Try
            Return 1.0F
        End Function

        ''' <summary>
        ''' Also given to each float content as its redraw callback; failures are swallowed as
        ''' recoverable so a redraw request never throws.
        ''' </summary>
        Private Sub RequestInvalidate()
            If _rootHost Is Nothing Then Return
            Try
                _rootHost.RequestInvalidate()
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowRecoverable(
                    ex,
                    "DRAVOLIODrawer.RequestInvalidate",
                    "RequestInvalidate",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\Drawer\DRAVOLIODrawer.vb",
                    338)
            End Try
        End Sub

        ''' <summary>
        ''' A close request from the panel closes the float with the programmatic reason, the same
        ''' path as Close.
        ''' </summary>
        Private Sub OnPanelCloseRequested(sender As Object, e As EventArgs)
            CloseCore(DRAVOLIOFloatCloseReason.Programmatic)
        End Sub

        Private Shared Function NormalizeText(value As String) As String
            Return DRAVOLIODrawerFloatPolicy.NormalizeTitle(value)
        End Function

        Private Shared Function NormalizeSide(value As DRAVOLIODrawerSide) As DRAVOLIODrawerSide
            Return DRAVOLIODrawerFloatPolicy.NormalizeSide(value)
        End Function

        Private Shared Function NormalizeWidth(value As Single) As Single
            Return DRAVOLIODrawerFloatPolicy.NormalizeWidth(value)
        End Function

        ''' <summary>
        ''' Listener exceptions are logged and swallowed so they cannot escape into the float
        ''' runtime's open callback.
        ''' </summary>
        Private Sub RaiseOpenedSafe()
            Try
                RaiseEvent Opened(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIODrawer.Opened",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "RaiseOpenedSafe",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\Drawer\DRAVOLIODrawer.vb",
                    363)
            End Try
        End Sub

        ''' <summary>
        ''' Same protection for Closed, which runs inside the runtime's close callback.
        ''' </summary>
        Private Sub RaiseClosedSafe()
            Try
                RaiseEvent Closed(Me, EventArgs.Empty)
            Catch ex As Exception
                DRAVOLIOExceptionSilencer.SwallowBoundary(
                    ex,
                    "DRAVOLIODrawer.Closed",
                    DRAVOLIOExceptionHandlingCategory.DiagnosticOnly,
                    "RaiseClosedSafe",
                    "D:\My Work Space\Visual Basic\DRAVOLIO\ZenleNor\Component\Navigation\Drawer\DRAVOLIODrawer.vb",
                    371)
            End Try
        End Sub

        ''' <summary>
        ''' Ignores this drawer's state and returns the manifest from CreateCurrent.
        ''' </summary>
        Friend Function CreateDrawerReadinessManifest() As DRAVOLIODrawerReadinessManifest
            Return DRAVOLIODrawerReadinessManifest.CreateCurrent()
        End Function

        ''' <summary>
        ''' Marks disposed first, so IsOpen reports false from here on, then detaches the panel
        ''' handler before closing so later panel close requests no longer reach this drawer. A
        ''' second call returns at once.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _disposed = True
            RemoveHandler _panel.CloseRequested, AddressOf OnPanelCloseRequested
            CloseCore(DRAVOLIOFloatCloseReason.Programmatic)
            _content = Nothing
            _handle = Nothing
        End Sub

    End Class

End Namespace
