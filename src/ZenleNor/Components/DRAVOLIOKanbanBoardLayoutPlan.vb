' Turns a responsive layout profile into the kanban board's pixel sizes, item-window limits and
' show/hide flags. The shared Create factory does all of this work once, and the getters then only
' read the results back. Create resolves a profile, falling back to one built from an empty size
' with this type's Thresholds. It reads the DPI and three scale factors, picks flags and window
' limits by mode, converts each DIP value with ScaleDip, and hands everything to the private
' constructor, which clamps it again. A plan never changes after construction, so a different
' profile needs a new plan, and the two EnsureVisible methods keep a selection inside the plan's
' mode-dependent windows.
Option Strict On
Option Explicit On

Imports ZenleNor.Layout

Namespace ZenleNor.Components
    ''' <summary>
    '''     Internal Fluent layout-policy plan for <see cref="DRAVOLIOKanbanBoard"/>.
    '''     It owns visible column/card limits, strict DIP constants, and responsive-mode
    '''     visibility flags while leaving painting, hit-testing, and Self DRAVOLIOSize ownership
    '''     to the control boundary.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOKanbanBoardLayoutPlan

        ''' <summary>
        ''' The resolved profile, which is never Nothing after construction; Mode and Dpi below are
        ''' read from it once, in the constructor.
        ''' </summary>
        Private ReadOnly _ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Private ReadOnly _Mode As DRAVOLIOResponsiveLayoutMode
        Private ReadOnly _Dpi As Single

        ''' <summary>
        ''' Each size is a DIP value multiplied by the profile's DPI scale and by its chrome, gap or
        ''' content scale, then forced to a finite, non-negative number. Header and footer sizes are
        ''' zero when their section is hidden.
        ''' </summary>
        Private ReadOnly _PaddingPx As Single
        Private ReadOnly _HeaderHeightPx As Single
        Private ReadOnly _HeaderGapPx As Single
        Private ReadOnly _FooterHeightPx As Single
        Private ReadOnly _FooterGapPx As Single
        Private ReadOnly _ColumnGapPx As Single
        Private ReadOnly _ColumnPaddingPx As Single
        Private ReadOnly _ColumnHeaderHeightPx As Single
        Private ReadOnly _ColumnRadiusPx As Single
        Private ReadOnly _CardHeightPx As Single
        Private ReadOnly _CardGapPx As Single
        Private ReadOnly _CardRadiusPx As Single
        Private ReadOnly _CardInnerPaddingPx As Single
        Private ReadOnly _BadgeWidthPx As Single
        Private ReadOnly _BadgeHeightPx As Single
        Private ReadOnly _BadgeRadiusPx As Single
        Private ReadOnly _BadgeGapPx As Single
        Private ReadOnly _MarkerWidthPx As Single
        Private ReadOnly _MarkerInsetPx As Single
        Private ReadOnly _SummaryWidthPx As Single

        ''' <summary>
        ''' These limits are at least 1, so the index helpers always work with a window of at least
        ''' one item.
        ''' </summary>
        Private ReadOnly _MaxVisibleColumns As Integer
        Private ReadOnly _MaxVisibleCardsPerColumn As Integer
        ''' <summary>
        ''' Create chooses these flags from the mode alone, and the constructor stores them exactly
        ''' as given.
        ''' </summary>
        Private ReadOnly _ShowHeader As Boolean
        Private ReadOnly _ShowHeaderSummary As Boolean
        Private ReadOnly _ShowFooter As Boolean
        Private ReadOnly _ShowCardDetail As Boolean
        Private ReadOnly _ShowCardBadge As Boolean
        Private ReadOnly _ShowColumnCountPill As Boolean

        ''' <summary>
        ''' These breakpoints are passed to DRAVOLIOResponsiveLayoutResolver only when no profile is
        ''' supplied. Changing them affects profiles this type resolves itself, not profiles passed
        ''' in by callers.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
            860.0F,
            460.0F,
            680.0F,
            360.0F,
            420.0F,
            260.0F,
            240.0F,
            170.0F)

        ''' <summary>
        ''' Never Nothing: a missing profile is replaced during construction.
        ''' </summary>
        Friend ReadOnly Property ResponsiveProfile() As DRAVOLIOResponsiveLayoutProfile
            Get
                Return _ResponsiveProfile
            End Get
        End Property

        Friend ReadOnly Property Mode() As DRAVOLIOResponsiveLayoutMode
            Get
                Return _Mode
            End Get
        End Property

        Friend ReadOnly Property Dpi() As Single
            Get
                Return _Dpi
            End Get
        End Property

        Friend ReadOnly Property PaddingPx() As Single
            Get
                Return _PaddingPx
            End Get
        End Property

        Friend ReadOnly Property HeaderHeightPx() As Single
            Get
                Return _HeaderHeightPx
            End Get
        End Property

        Friend ReadOnly Property HeaderGapPx() As Single
            Get
                Return _HeaderGapPx
            End Get
        End Property

        Friend ReadOnly Property FooterHeightPx() As Single
            Get
                Return _FooterHeightPx
            End Get
        End Property

        Friend ReadOnly Property FooterGapPx() As Single
            Get
                Return _FooterGapPx
            End Get
        End Property

        Friend ReadOnly Property ColumnGapPx() As Single
            Get
                Return _ColumnGapPx
            End Get
        End Property

        Friend ReadOnly Property ColumnPaddingPx() As Single
            Get
                Return _ColumnPaddingPx
            End Get
        End Property

        Friend ReadOnly Property ColumnHeaderHeightPx() As Single
            Get
                Return _ColumnHeaderHeightPx
            End Get
        End Property

        Friend ReadOnly Property ColumnRadiusPx() As Single
            Get
                Return _ColumnRadiusPx
            End Get
        End Property

        Friend ReadOnly Property CardHeightPx() As Single
            Get
                Return _CardHeightPx
            End Get
        End Property

        Friend ReadOnly Property CardGapPx() As Single
            Get
                Return _CardGapPx
            End Get
        End Property

        Friend ReadOnly Property CardRadiusPx() As Single
            Get
                Return _CardRadiusPx
            End Get
        End Property

        Friend ReadOnly Property CardInnerPaddingPx() As Single
            Get
                Return _CardInnerPaddingPx
            End Get
        End Property

        Friend ReadOnly Property BadgeWidthPx() As Single
            Get
                Return _BadgeWidthPx
            End Get
        End Property

        Friend ReadOnly Property BadgeHeightPx() As Single
            Get
                Return _BadgeHeightPx
            End Get
        End Property

        Friend ReadOnly Property BadgeRadiusPx() As Single
            Get
                Return _BadgeRadiusPx
            End Get
        End Property

        Friend ReadOnly Property BadgeGapPx() As Single
            Get
                Return _BadgeGapPx
            End Get
        End Property

        Friend ReadOnly Property MarkerWidthPx() As Single
            Get
                Return _MarkerWidthPx
            End Get
        End Property

        Friend ReadOnly Property MarkerInsetPx() As Single
            Get
                Return _MarkerInsetPx
            End Get
        End Property

        Friend ReadOnly Property SummaryWidthPx() As Single
            Get
                Return _SummaryWidthPx
            End Get
        End Property

        ''' <summary>
        ''' Both window limits are at least 1 because the constructor applies Math.Max(1, ...) to
        ''' them.
        ''' </summary>
        Friend ReadOnly Property MaxVisibleColumns() As Integer
            Get
                Return _MaxVisibleColumns
            End Get
        End Property

        Friend ReadOnly Property MaxVisibleCardsPerColumn() As Integer
            Get
                Return _MaxVisibleCardsPerColumn
            End Get
        End Property

        Friend ReadOnly Property ShowHeader() As Boolean
            Get
                Return _ShowHeader
            End Get
        End Property

        ''' <summary>
        ''' Create decides this flag separately from ShowHeader, but the only modes that allow a
        ''' summary (Full and Dense) also allow the header.
        ''' </summary>
        Friend ReadOnly Property ShowHeaderSummary() As Boolean
            Get
                Return _ShowHeaderSummary
            End Get
        End Property

        Friend ReadOnly Property ShowFooter() As Boolean
            Get
                Return _ShowFooter
            End Get
        End Property

        Friend ReadOnly Property ShowCardDetail() As Boolean
            Get
                Return _ShowCardDetail
            End Get
        End Property

        Friend ReadOnly Property ShowCardBadge() As Boolean
            Get
                Return _ShowCardBadge
            End Get
        End Property

        Friend ReadOnly Property ShowColumnCountPill() As Boolean
            Get
                Return _ShowColumnCountPill
            End Get
        End Property

        ''' <summary>
        ''' Create is the only shown caller. Every Single still goes through PositiveOrZero and
        ''' every limit through Math.Max(1, ...), so even hand-built values end up finite,
        ''' non-negative and at least one item wide.
        ''' </summary>
        Private Sub New(ByVal profile As DRAVOLIOResponsiveLayoutProfile,
                        ByVal paddingPx As Single,
                        ByVal headerHeightPx As Single,
                        ByVal headerGapPx As Single,
                        ByVal footerHeightPx As Single,
                        ByVal footerGapPx As Single,
                        ByVal columnGapPx As Single,
                        ByVal columnPaddingPx As Single,
                        ByVal columnHeaderHeightPx As Single,
                        ByVal columnRadiusPx As Single,
                        ByVal cardHeightPx As Single,
                        ByVal cardGapPx As Single,
                        ByVal cardRadiusPx As Single,
                        ByVal cardInnerPaddingPx As Single,
                        ByVal badgeWidthPx As Single,
                        ByVal badgeHeightPx As Single,
                        ByVal badgeRadiusPx As Single,
                        ByVal badgeGapPx As Single,
                        ByVal markerWidthPx As Single,
                        ByVal markerInsetPx As Single,
                        ByVal summaryWidthPx As Single,
                        ByVal maxVisibleColumns As Integer,
                        ByVal maxVisibleCardsPerColumn As Integer,
                        ByVal showHeader As Boolean,
                        ByVal showHeaderSummary As Boolean,
                        ByVal showFooter As Boolean,
                        ByVal showCardDetail As Boolean,
                        ByVal showCardBadge As Boolean,
                        ByVal showColumnCountPill As Boolean)

            ' This repeats Create's fallback for a Nothing profile, so a plan can never be built
            ' without a profile.
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(
                profile,
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SkiaSharp.SKSize.Empty,
                    DRAVOLIOSize.Default,
                    Thresholds))

            _ResponsiveProfile = resolvedProfile
            _Mode = resolvedProfile.Mode
            _Dpi = resolvedProfile.DpiScale
            ' ScaleDip returns finite values for finite inputs, but a product of large finite
            ' factors can still overflow to infinity. PositiveOrZero turns that case into 0.
            _PaddingPx = PositiveOrZero(paddingPx)
            _HeaderHeightPx = PositiveOrZero(headerHeightPx)
            _HeaderGapPx = PositiveOrZero(headerGapPx)
            _FooterHeightPx = PositiveOrZero(footerHeightPx)
            _FooterGapPx = PositiveOrZero(footerGapPx)
            _ColumnGapPx = PositiveOrZero(columnGapPx)
            _ColumnPaddingPx = PositiveOrZero(columnPaddingPx)
            _ColumnHeaderHeightPx = PositiveOrZero(columnHeaderHeightPx)
            _ColumnRadiusPx = PositiveOrZero(columnRadiusPx)
            _CardHeightPx = PositiveOrZero(cardHeightPx)
            _CardGapPx = PositiveOrZero(cardGapPx)
            _CardRadiusPx = PositiveOrZero(cardRadiusPx)
            _CardInnerPaddingPx = PositiveOrZero(cardInnerPaddingPx)
            _BadgeWidthPx = PositiveOrZero(badgeWidthPx)
            _BadgeHeightPx = PositiveOrZero(badgeHeightPx)
            _BadgeRadiusPx = PositiveOrZero(badgeRadiusPx)
            _BadgeGapPx = PositiveOrZero(badgeGapPx)
            _MarkerWidthPx = PositiveOrZero(markerWidthPx)
            _MarkerInsetPx = PositiveOrZero(markerInsetPx)
            _SummaryWidthPx = PositiveOrZero(summaryWidthPx)
            ' A zero or negative KanbanBoardTokens limit therefore still gives a one-item window.
            _MaxVisibleColumns = Math.Max(1, maxVisibleColumns)
            _MaxVisibleCardsPerColumn = Math.Max(1, maxVisibleCardsPerColumn)
            _ShowHeader = showHeader
            _ShowHeaderSummary = showHeaderSummary
            _ShowFooter = showFooter
            _ShowCardDetail = showCardDetail
            _ShowCardBadge = showCardBadge
            _ShowColumnCountPill = showColumnCountPill
        End Sub

        ''' <summary>
        ''' Create runs in three steps: read the scales from the profile, choose flags and limits by
        ''' mode, then scale the DIP tokens. The flags also feed the sizes, so a hidden header or
        ''' footer gets zero height and zero gap, and cards without details get a shorter height.
        ''' </summary>
        Friend Shared Function Create(ByVal profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOKanbanBoardLayoutPlan
            ' When no profile is given, it is resolved from an empty size at the default DRAVOLIOSize,
            ' using this plan's thresholds.
            Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(
                profile,
                DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SkiaSharp.SKSize.Empty,
                    DRAVOLIOSize.Default,
                    Thresholds))

            ' The chrome scale sizes fixed furniture: padding, heights, radii, badges, the marker
            ' and the summary. The gap scale sizes spacing, and the content scale sizes only the
            ' card height.
            Dim chromeScale As Single = resolvedProfile.ChromeScale
            Dim gapScale As Single = resolvedProfile.GapScale
            Dim contentScale As Single = resolvedProfile.ContentScale
            Dim dpi As Single = resolvedProfile.DpiScale

            ' Responsive rule: board-level chrome is only allowed to disappear in cramped
            ' or collapsed states. Column cards may compress, but task identity remains.
            Dim canShowHeader As Boolean = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            ' Summary and card detail appear only in Full and Dense, and the footer also appears
            ' in Compact. Badges are dropped in Minimal and Collapsed, while the header and the
            ' count pill are dropped only in Collapsed.
            Dim canShowHeaderSummary As Boolean = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
                                                  resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            Dim canShowFooter As Boolean = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
                                           resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense OrElse
                                           resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Compact
            Dim canShowCardDetail As Boolean = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Full OrElse
                                               resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
            Dim canShowCardBadge As Boolean = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Minimal AndAlso
                                              resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
            Dim canShowColumnCountPill As Boolean = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed

            ' Responsive rule: compact board content intentionally shows fewer lanes and
            ' smaller local windows before compressing task meaning.
            Dim maxVisibleColumns As Integer
            ' Dense caps the column count at 3 but never above the token, and Compact uses exactly
            ' 2 without consulting the token. Every other mode, including Minimal and Collapsed,
            ' shows one column.
            Select Case resolvedProfile.Mode
                Case DRAVOLIOResponsiveLayoutMode.Full
                    maxVisibleColumns = ZenleNor.Values.KanbanBoardTokens.MaxVisibleColumns
                Case DRAVOLIOResponsiveLayoutMode.Dense
                    maxVisibleColumns = Math.Min(3, ZenleNor.Values.KanbanBoardTokens.MaxVisibleColumns)
                Case DRAVOLIOResponsiveLayoutMode.Compact
                    maxVisibleColumns = 2
                Case Else
                    maxVisibleColumns = 1
            End Select

            Dim maxVisibleCardsPerColumn As Integer
            ' Below Full, the card window shrinks to at most 4, 3 and then 2 cards. Each Math.Min
            ' keeps the value from exceeding the token.
            Select Case resolvedProfile.Mode
                Case DRAVOLIOResponsiveLayoutMode.Full
                    maxVisibleCardsPerColumn = ZenleNor.Values.KanbanBoardTokens.MaxVisibleCardsPerColumn
                Case DRAVOLIOResponsiveLayoutMode.Dense
                    maxVisibleCardsPerColumn = Math.Min(4, ZenleNor.Values.KanbanBoardTokens.MaxVisibleCardsPerColumn)
                Case DRAVOLIOResponsiveLayoutMode.Compact
                    maxVisibleCardsPerColumn = Math.Min(3, ZenleNor.Values.KanbanBoardTokens.MaxVisibleCardsPerColumn)
                Case Else
                    maxVisibleCardsPerColumn = Math.Min(2, ZenleNor.Values.KanbanBoardTokens.MaxVisibleCardsPerColumn)
            End Select

            ' Worked example at DPI 1.5 with gap scale 0.8: the 10 DIP header gap becomes 10 × 1.5
            ' × 0.8 = 12 px. Card height uses the token only when details show, otherwise 48 DIP,
            ' and it is multiplied by the content scale rather than the chrome scale.
            Return New DRAVOLIOKanbanBoardLayoutPlan(
                profile:=resolvedProfile,
                paddingPx:=ScaleDip(ZenleNor.Values.KanbanBoardTokens.PaddingDip, dpi, chromeScale),
                headerHeightPx:=If(canShowHeader, ScaleDip(ZenleNor.Values.KanbanBoardTokens.HeaderHeightDip, dpi, chromeScale), 0.0F),
                headerGapPx:=If(canShowHeader, ScaleDip(10.0F, dpi, gapScale), 0.0F),
                footerHeightPx:=If(canShowFooter, ScaleDip(ZenleNor.Values.KanbanBoardTokens.FooterHeightDip, dpi, chromeScale), 0.0F),
                footerGapPx:=If(canShowFooter, ScaleDip(8.0F, dpi, gapScale), 0.0F),
                columnGapPx:=ScaleDip(ZenleNor.Values.KanbanBoardTokens.ColumnGapDip, dpi, gapScale),
                columnPaddingPx:=ScaleDip(ZenleNor.Values.KanbanBoardTokens.ColumnPaddingDip, dpi, chromeScale),
                columnHeaderHeightPx:=ScaleDip(ZenleNor.Values.KanbanBoardTokens.ColumnHeaderHeightDip, dpi, chromeScale),
                columnRadiusPx:=ScaleDip(ZenleNor.Values.KanbanBoardTokens.ColumnRadiusDip, dpi, chromeScale),
                cardHeightPx:=ScaleDip(If(canShowCardDetail, ZenleNor.Values.KanbanBoardTokens.CardHeightDip, 48.0F), dpi, contentScale),
                cardGapPx:=ScaleDip(ZenleNor.Values.KanbanBoardTokens.CardGapDip, dpi, gapScale),
                cardRadiusPx:=ScaleDip(ZenleNor.Values.KanbanBoardTokens.CardRadiusDip, dpi, chromeScale),
                cardInnerPaddingPx:=ScaleDip(10.0F, dpi, chromeScale),
                badgeWidthPx:=ScaleDip(ZenleNor.Values.KanbanBoardTokens.BadgeWidthDip, dpi, chromeScale),
                badgeHeightPx:=ScaleDip(ZenleNor.Values.KanbanBoardTokens.BadgeHeightDip, dpi, chromeScale),
                badgeRadiusPx:=ScaleDip(ZenleNor.Values.KanbanBoardTokens.BadgeRadiusDip, dpi, chromeScale),
                badgeGapPx:=ScaleDip(8.0F, dpi, gapScale),
                markerWidthPx:=ScaleDip(2.0F, dpi, chromeScale),
                markerInsetPx:=ScaleDip(10.0F, dpi, gapScale),
                summaryWidthPx:=ScaleDip(220.0F, dpi, chromeScale),
                maxVisibleColumns:=maxVisibleColumns,
                maxVisibleCardsPerColumn:=maxVisibleCardsPerColumn,
                showHeader:=canShowHeader,
                showHeaderSummary:=canShowHeaderSummary,
                showFooter:=canShowFooter,
                showCardDetail:=canShowCardDetail,
                showCardBadge:=canShowCardBadge,
                showColumnCountPill:=canShowColumnCountPill)
        End Function

        ''' <summary>
        ''' The window size comes from this plan's mode, unlike the fixed-size helper in
        ''' DRAVOLIOKanbanBoardPolicy.
        ''' </summary>
        Friend Function EnsureVisibleColumnIndex(ByVal selectedIndex As Integer,
                                                 ByVal currentLeftIndex As Integer,
                                                 ByVal columnCount As Integer) As Integer
            ' The window size comes from the mode, so in Compact mode the selected column is kept
            ' inside a two-column window.
            Return EnsureVisibleIndex(selectedIndex, currentLeftIndex, columnCount, MaxVisibleColumns)
        End Function

        Friend Function EnsureVisibleCardIndex(ByVal selectedIndex As Integer,
                                               ByVal currentTopIndex As Integer,
                                               ByVal cardCount As Integer) As Integer
            ' In Compact mode the selected card is kept inside a window of at most three cards.
            Return EnsureVisibleIndex(selectedIndex, currentTopIndex, cardCount, MaxVisibleCardsPerColumn)
        End Function

        ''' <summary>
        ''' Returns the first visible index of a window of visibleCapacity items that contains
        ''' selectedIndex. The window moves only as far as it must, and the caller stores the result
        ''' as its new left or top index.
        ''' </summary>
        Private Shared Function EnsureVisibleIndex(ByVal selectedIndex As Integer,
                                                   ByVal currentStartIndex As Integer,
                                                   ByVal itemCount As Integer,
                                                   ByVal visibleCapacity As Integer) As Integer
            ' An empty or negative item count always yields start 0.
            If itemCount <= 0 Then Return 0

            Dim capacity As Integer = Math.Max(1, visibleCapacity)
            ' maxStartIndex stops the window from running past the end of the list. For example,
            ' 10 items with a capacity of 3 give a last start of 7, which shows items 7 to 9.
            Dim maxStartIndex As Integer = Math.Max(0, itemCount - capacity)
            ' A start left over from a longer list is pulled back into range before any
            ' comparison, so a shrinking list never leaves blank slots at the end.
            Dim normalizedStart As Integer = Math.Max(0, Math.Min(currentStartIndex, maxStartIndex))

            ' A negative selection means nothing is selected, so the window stays where it is.
            If selectedIndex < 0 Then
                Return normalizedStart
            End If

            ' If the selection lies before the window, the window scrolls so the selection becomes
            ' its first item.
            If selectedIndex < normalizedStart Then
                Return Math.Max(0, selectedIndex)
            End If

            ' If the selection lies past the window, the window scrolls so the selection becomes
            ' its last item. With 10 items, capacity 3 and start 1, selecting 5 gives 5 − 3 + 1 =
            ' 3, showing items 3 to 5. Selecting 12 is capped at 7.
            If selectedIndex >= normalizedStart + capacity Then
                Return Math.Max(0, Math.Min(maxStartIndex, selectedIndex - capacity + 1))
            End If

            Return normalizedStart
        End Function

        ''' <summary>
        ''' A non-finite or non-positive DIP value gives 0, so that size simply vanishes. A bad DPI
        ''' or scale falls back to 1 instead, so the value stays unscaled rather than being zeroed.
        ''' </summary>
        Private Shared Function ScaleDip(ByVal valueDip As Single,
                                         ByVal dpi As Single,
                                         ByVal scale As Single) As Single
            If Single.IsNaN(valueDip) OrElse Single.IsInfinity(valueDip) OrElse valueDip <= 0.0F Then
                Return 0.0F
            End If

            Dim resolvedDpi As Single = If(
                Single.IsNaN(dpi) OrElse Single.IsInfinity(dpi) OrElse dpi <= 0.0F,
                1.0F,
                dpi)
            Dim resolvedScale As Single = If(
                Single.IsNaN(scale) OrElse Single.IsInfinity(scale) OrElse scale <= 0.0F,
                1.0F,
                scale)

            Return valueDip * resolvedDpi * resolvedScale
        End Function

        ''' <summary>
        ''' Unlike ScaleDip, this keeps an exact zero and rejects only negative and non-finite
        ''' values.
        ''' </summary>
        Private Shared Function PositiveOrZero(ByVal value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                Return 0.0F
            End If

            Return value
        End Function

    End Class

End Namespace
