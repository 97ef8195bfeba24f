' Turns a responsive layout profile into fixed pixel measurements and visibility switches for a
' transfer list with two item panels. Create reads the profile's mode to choose a pane
' arrangement, which parts are shown and how many rows are listed. It then multiplies design
' tokens by dpi-derived scale factors and passes the results to the private constructor. The
' constructor clamps every measurement so that none is NaN, infinite or negative, and stores it in
' a read-only property. Each plan is therefore an immutable value computed once per profile.
Imports SkiaSharp
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOTransferListLayoutPlan
        ''' <summary>
        ''' Breakpoint values handed to the resolver whenever a default profile has to be built
        ''' because none was supplied.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds =
            New DRAVOLIOResponsiveLayoutThresholds(760.0F, 360.0F, 620.0F, 300.0F, 430.0F, 260.0F, 240.0F, 190.0F)

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                        kind As DRAVOLIOTransferListLayoutKind,
                        contentInsetPx As Single,
                        headerHeightPx As Single,
                        headerGapPx As Single,
                        panelPaddingPx As Single,
                        gapPx As Single,
                        railWidthPx As Single,
                        railHeightPx As Single,
                        panelRadiusPx As Single,
                        rowHeightPx As Single,
                        rowGapPx As Single,
                        searchHeightPx As Single,
                        buttonHeightPx As Single,
                        buttonGapPx As Single,
                        buttonRadiusPx As Single,
                        maxVisibleRows As Integer,
                        showTitle As Boolean,
                        showSearch As Boolean,
                        showPanelCounts As Boolean)
            ' A null profile is replaced by one resolved from an empty logical size and the
            ' default control size, using the thresholds above.
            Dim resolvedProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                DRAVOLIOSizeLayoutIntegrationContext.Empty,
                SKSize.Empty,
                DRAVOLIOSize.Default,
                Thresholds))
            _ResponsiveProfile = resolvedProfile
            _Mode = resolvedProfile.Mode
            _Kind = kind
            ' Dpi comes from the profile, not from the scaled arguments. A zero, negative, NaN or
            ' infinite scale becomes 1.0, and anything below 0.64 is raised to 0.64.
            _Dpi = Math.Max(0.64F, PositiveOrDefault(resolvedProfile.DpiScale, 1.0F))
            ' Spacing values only need to be non-negative: NaN, infinite or negative inputs become
            ' 0. Zero itself is kept, so hidden parts such as the header can collapse.
            _ContentInsetPx = PositiveOrZero(contentInsetPx)
            _HeaderHeightPx = PositiveOrZero(headerHeightPx)
            _HeaderGapPx = PositiveOrZero(headerGapPx)
            _PanelPaddingPx = PositiveOrZero(panelPaddingPx)
            _GapPx = PositiveOrZero(gapPx)
            _RailWidthPx = PositiveOrZero(railWidthPx)
            _RailHeightPx = PositiveOrZero(railHeightPx)
            _PanelRadiusPx = PositiveOrZero(panelRadiusPx)
            ' Row and button heights have floors of 18 and 20 pixels, so a zero or invalid input
            ' gets the floor, as does a small value such as 12.
            _RowHeightPx = Math.Max(18.0F, PositiveOrDefault(rowHeightPx, 18.0F))
            _RowGapPx = PositiveOrZero(rowGapPx)
            _SearchHeightPx = PositiveOrZero(searchHeightPx)
            _ButtonHeightPx = Math.Max(20.0F, PositiveOrDefault(buttonHeightPx, 20.0F))
            _ButtonGapPx = PositiveOrZero(buttonGapPx)
            _ButtonRadiusPx = PositiveOrZero(buttonRadiusPx)
            ' At least one row is listed even when a zero or negative count is passed.
            _MaxVisibleRows = Math.Max(1, maxVisibleRows)
            _ShowTitle = showTitle
            _ShowSearch = showSearch
            _ShowPanelCounts = showPanelCounts
            ' Both Stacked and Minimal count as stacked; only TwoPane is not.
            _IsStacked = kind <> DRAVOLIOTransferListLayoutKind.TwoPane
        End Sub

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property Kind As DRAVOLIOTransferListLayoutKind
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property ContentInsetPx As Single
        Friend ReadOnly Property HeaderHeightPx As Single
        Friend ReadOnly Property HeaderGapPx As Single
        Friend ReadOnly Property PanelPaddingPx As Single
        Friend ReadOnly Property GapPx As Single
        Friend ReadOnly Property RailWidthPx As Single
        Friend ReadOnly Property RailHeightPx As Single
        Friend ReadOnly Property PanelRadiusPx As Single
        Friend ReadOnly Property RowHeightPx As Single
        Friend ReadOnly Property RowGapPx As Single
        Friend ReadOnly Property SearchHeightPx As Single
        Friend ReadOnly Property ButtonHeightPx As Single
        Friend ReadOnly Property ButtonGapPx As Single
        Friend ReadOnly Property ButtonRadiusPx As Single
        Friend ReadOnly Property MaxVisibleRows As Integer
        Friend ReadOnly Property ShowTitle As Boolean
        Friend ReadOnly Property ShowSearch As Boolean
        Friend ReadOnly Property ShowPanelCounts As Boolean
        Friend ReadOnly Property IsStacked As Boolean

        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOTransferListLayoutPlan
            Dim resolvedProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                DRAVOLIOSizeLayoutIntegrationContext.Empty,
                SKSize.Empty,
                DRAVOLIOSize.Default,
                Thresholds))
            Dim dpi = resolvedProfile.DpiScale
            ' Each factor is the profile's dpi times one of its scales, floored at 0.64. E.g. dpi
            ' 1.5 with ChromeScale 0.8 gives chrome 1.2, while dpi 0.5 with a scale of 1.0 gives
            ' 0.64 rather than 0.5.
            Dim chrome = Math.Max(0.64F, dpi * resolvedProfile.ChromeScale)
            Dim gap = Math.Max(0.64F, dpi * resolvedProfile.GapScale)
            Dim content = Math.Max(0.64F, dpi * resolvedProfile.ContentScale)
            ' Minimal is the default kind and applies to every mode other than Full, Dense and
            ' Compact.
            Dim kind = DRAVOLIOTransferListLayoutKind.Minimal

            Select Case resolvedProfile.Mode
                Case DRAVOLIOResponsiveLayoutMode.Full,
                     DRAVOLIOResponsiveLayoutMode.Dense
                    kind = DRAVOLIOTransferListLayoutKind.TwoPane
                Case DRAVOLIOResponsiveLayoutMode.Compact
                    kind = DRAVOLIOTransferListLayoutKind.Stacked
            End Select

            ' The title is hidden only when Collapsed, search is hidden in Minimal and Collapsed,
            ' and panel counts appear only in Full, Dense and Compact.
            Dim showTitle = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim showSearch = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal AndAlso
                             resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim showPanelCounts = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
                                  resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense OrElse
                                  resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Compact
            Dim maxVisibleRows As Integer
            ' Full takes the token row limit, while Dense, Compact and all other modes use fixed
            ' limits of 7, 5 and 3 rows.
            Select Case resolvedProfile.Mode
                Case DRAVOLIOResponsiveLayoutMode.Full
                    maxVisibleRows = TransferListTokens.MaxVisibleRows
                Case DRAVOLIOResponsiveLayoutMode.Dense
                    maxVisibleRows = 7
                Case DRAVOLIOResponsiveLayoutMode.Compact
                    maxVisibleRows = 5
                Case Else
                    maxVisibleRows = 3
            End Select

            ' Hidden parts get zero size: no title means zero header height and header gap, and no
            ' search means zero search height. The rail has width in TwoPane and height otherwise;
            ' e.g. Stacked with chrome 1.2 gets a rail 0 wide and 50.4 high. Row height uses the
            ' token when search is shown and 30 otherwise, and is scaled by content, not chrome.
            Return New DRAVOLIOTransferListLayoutPlan(
                resolvedProfile,
                kind,
                TransferListTokens.PaddingDip * chrome,
                If(showTitle, TransferListTokens.HeaderHeightDip * chrome, 0.0F),
                If(showTitle, 12.0F * gap, 0.0F),
                TransferListTokens.PanelPaddingDip * chrome,
                TransferListTokens.GapDip * gap,
                If(kind = DRAVOLIOTransferListLayoutKind.TwoPane, TransferListTokens.CenterRailWidthDip * chrome, 0.0F),
                If(kind = DRAVOLIOTransferListLayoutKind.TwoPane, 0.0F, 42.0F * chrome),
                TransferListTokens.PanelRadiusDip * chrome,
                If(showSearch, TransferListTokens.RowHeightDip, 30.0F) * content,
                TransferListTokens.RowGapDip * gap,
                If(showSearch, 26.0F * chrome, 0.0F),
                TransferListTokens.ButtonHeightDip * chrome,
                TransferListTokens.ButtonGapDip * gap,
                TransferListTokens.ButtonRadiusDip * chrome,
                maxVisibleRows,
                showTitle,
                showSearch,
                showPanelCounts)
        End Function

        ''' <summary>
        ''' Treats zero as missing, so it suits values that must be strictly positive.
        ''' </summary>
        Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F, fallback, value)
        End Function

        ''' <summary>
        ''' Keeps zero and positive finite values; everything else becomes 0.
        ''' </summary>
        Private Shared Function PositiveOrZero(value As Single) As Single
            Return If(Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F, 0.0F, value)
        End Function
    End Class

End Namespace
