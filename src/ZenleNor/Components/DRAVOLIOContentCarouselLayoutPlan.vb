' Converts a responsive layout profile into an immutable set of pixel sizes and visibility flags
' for a content carousel. Create first resolves the profile, building one from an empty context
' and size with Thresholds when none is given. It derives chrome, gap and content scale factors
' from the profile's DPI scale and per-category scales, picks the visibility flags from the layout
' mode, and multiplies design tokens by the matching scale. The private constructor then cleans
' every value: negative, NaN or infinite sizes become zero, the side-card scale is kept within
' 0.35 to 1.0, and the indicator count is kept at one or more.
Option Strict On
Option Explicit On
Option Infer Off

Imports ZenleNor.Layout
Imports SkiaSharp

Namespace ZenleNor.Components
''' <summary>
''' Resolves DRAVOLIO content carousel density and spacing from the advisory layout lane.
''' </summary>
Friend NotInheritable Class DRAVOLIOContentCarouselLayoutPlan
    ''' <summary>
    ''' Thresholds are passed to the resolver only when a null profile must be built from an empty
    ''' context, and they are visible to the rest of the assembly.
    ''' </summary>
    Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds = New DRAVOLIOResponsiveLayoutThresholds(
        820.0F,
        390.0F,
        660.0F,
        320.0F,
        430.0F,
        250.0F,
        240.0F,
        160.0F)

    ''' <summary>
    ''' Holds the profile after the null fallback, so its Mode matches the flags chosen in Create.
    ''' </summary>
    Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
    ''' <summary>
    ''' The profile's DpiScale, replaced by 1.0 when it is not a positive finite number and then
    ''' floored at 0.64; for example, 0.5 becomes 0.64 and NaN becomes 1.0.
    ''' </summary>
    Friend ReadOnly Property Dpi As Single
    Friend ReadOnly Property ContentInsetPx As Single
    Friend ReadOnly Property HeaderHeightPx As Single
    Friend ReadOnly Property StageGapPx As Single
    Friend ReadOnly Property FooterHeightPx As Single
    Friend ReadOnly Property CardRadiusPx As Single
    Friend ReadOnly Property CardPaddingPx As Single
    ''' <summary>
    ''' Zero or invalid input becomes 0.76, and the result is clamped to 0.35..1.0; for example, 1.2
    ''' becomes 1.0 and 0.2 becomes 0.35.
    ''' </summary>
    Friend ReadOnly Property SideCardScale As Single
    Friend ReadOnly Property SideCardEdgeInsetPx As Single
    Friend ReadOnly Property CenterCardMaxWidthPx As Single
    Friend ReadOnly Property CenterCardMinWidthPx As Single
    Friend ReadOnly Property CenterCardMaxHeightPx As Single
    Friend ReadOnly Property NavButtonSizePx As Single
    Friend ReadOnly Property NavButtonRadiusPx As Single
    Friend ReadOnly Property NavButtonInsetPx As Single
    Friend ReadOnly Property IndicatorSizePx As Single
    Friend ReadOnly Property IndicatorSelectedWidthPx As Single
    Friend ReadOnly Property IndicatorGapPx As Single
    ''' <summary>
    ''' Kept at one or more even if a caller passes zero or a negative count.
    ''' </summary>
    Friend ReadOnly Property MaxVisibleIndicators As Integer
    ''' <summary>
    ''' The flags below are copied unchanged; Create derives them from the layout mode.
    ''' </summary>
    Friend ReadOnly Property ShowHeader As Boolean
    Friend ReadOnly Property ShowHeaderSummary As Boolean
    Friend ReadOnly Property ShowFooter As Boolean
    Friend ReadOnly Property ShowBoundaryText As Boolean
    Friend ReadOnly Property ShowSideCards As Boolean
    Friend ReadOnly Property ShowNavButtons As Boolean
    Friend ReadOnly Property ShowSubtitle As Boolean
    Friend ReadOnly Property ShowDetail As Boolean

    ''' <summary>
    ''' Private, so plans come only from Create; every size goes through PositiveOrZero here, so
    ''' stored values are finite and not negative.
    ''' </summary>
    Private Sub New(
            profile As DRAVOLIOResponsiveLayoutProfile,
            contentInsetPx As Single,
            headerHeightPx As Single,
            stageGapPx As Single,
            footerHeightPx As Single,
            cardRadiusPx As Single,
            cardPaddingPx As Single,
            sideCardScale As Single,
            sideCardEdgeInsetPx As Single,
            centerCardMaxWidthPx As Single,
            centerCardMinWidthPx As Single,
            centerCardMaxHeightPx As Single,
            navButtonSizePx As Single,
            navButtonRadiusPx As Single,
            navButtonInsetPx As Single,
            indicatorSizePx As Single,
            indicatorSelectedWidthPx As Single,
            indicatorGapPx As Single,
            maxVisibleIndicators As Integer,
            showHeader As Boolean,
            showHeaderSummary As Boolean,
            showFooter As Boolean,
            showBoundaryText As Boolean,
            showSideCards As Boolean,
            showNavButtons As Boolean,
            showSubtitle As Boolean,
            showDetail As Boolean)

        ' Repeats Create's fallback so the constructor does not depend on its caller having
        ' resolved the profile.
        Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
        Me._ResponsiveProfile = resolvedProfile
        Me._Mode = resolvedProfile.Mode
        Me._Dpi = Math.Max(0.64F, PositiveOrDefault(resolvedProfile.DpiScale, 1.0F))
        Me._ContentInsetPx = PositiveOrZero(contentInsetPx)
        Me._HeaderHeightPx = PositiveOrZero(headerHeightPx)
        Me._StageGapPx = PositiveOrZero(stageGapPx)
        Me._FooterHeightPx = PositiveOrZero(footerHeightPx)
        Me._CardRadiusPx = PositiveOrZero(cardRadiusPx)
        Me._CardPaddingPx = PositiveOrZero(cardPaddingPx)
        Me._SideCardScale = Math.Min(1.0F, Math.Max(0.35F, PositiveOrDefault(sideCardScale, 0.76F)))
        Me._SideCardEdgeInsetPx = PositiveOrZero(sideCardEdgeInsetPx)
        Me._CenterCardMaxWidthPx = PositiveOrZero(centerCardMaxWidthPx)
        Me._CenterCardMinWidthPx = PositiveOrZero(centerCardMinWidthPx)
        Me._CenterCardMaxHeightPx = PositiveOrZero(centerCardMaxHeightPx)
        Me._NavButtonSizePx = PositiveOrZero(navButtonSizePx)
        Me._NavButtonRadiusPx = PositiveOrZero(navButtonRadiusPx)
        Me._NavButtonInsetPx = PositiveOrZero(navButtonInsetPx)
        Me._IndicatorSizePx = PositiveOrZero(indicatorSizePx)
        Me._IndicatorSelectedWidthPx = PositiveOrZero(indicatorSelectedWidthPx)
        Me._IndicatorGapPx = PositiveOrZero(indicatorGapPx)
        ' Zero or a negative value becomes 1.
        Me._MaxVisibleIndicators = Math.Max(1, maxVisibleIndicators)
        Me._ShowHeader = showHeader
        Me._ShowHeaderSummary = showHeaderSummary
        Me._ShowFooter = showFooter
        Me._ShowBoundaryText = showBoundaryText
        Me._ShowSideCards = showSideCards
        Me._ShowNavButtons = showNavButtons
        Me._ShowSubtitle = showSubtitle
        Me._ShowDetail = showDetail
    End Sub

    ''' <summary>
    ''' Resolves the profile, derives three scale factors and the mode-driven flags, then passes
    ''' token-times-scale sizes to the constructor, which cleans them.
    ''' </summary>
    Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOContentCarouselLayoutPlan
        Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(DRAVOLIOSizeLayoutIntegrationContext.Empty, SKSize.Empty, DRAVOLIOSize.Default, Thresholds))
        Dim dpi As Single = resolvedProfile.DpiScale
        ' Each factor is DPI times a category scale, floored at 0.64; for example, dpi 1.5 with
        ' ChromeScale 0.8 gives 1.2, and dpi 1.0 with 0.5 gives 0.64. If either input is NaN,
        ' Math.Max returns NaN, and the constructor later turns those sizes into zero.
        Dim chromeScale As Single = Math.Max(0.64F, dpi * resolvedProfile.ChromeScale)
        Dim gapScale As Single = Math.Max(0.64F, dpi * resolvedProfile.GapScale)
        Dim contentScale As Single = Math.Max(0.64F, dpi * resolvedProfile.ContentScale)
        ' Collapsed mode hides the header, the footer, the nav buttons and the subtitle.
        Dim showHeader As Boolean = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
        ' The header summary, boundary text and side cards appear only in Regular or Dense mode.
        Dim showHeaderSummary As Boolean = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Regular OrElse resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
        Dim showFooter As Boolean = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
        Dim showBoundaryText As Boolean = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Regular OrElse resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
        Dim showSideCards As Boolean = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Regular OrElse resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense
        Dim showNavButtons As Boolean = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
        Dim showSubtitle As Boolean = resolvedProfile.Mode <> DRAVOLIOResponsiveLayoutMode.Collapsed
        ' Detail text also appears in Compact mode.
        Dim showDetail As Boolean = resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Regular OrElse resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense OrElse resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Compact
        ' Regular and Dense allow 8 indicators; every other mode allows 5.
        Dim maxIndicators As Integer = If(resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Regular OrElse resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense, 8, 5)
        ' Header and footer heights are zero when hidden, Dense uses a fixed side-card scale of
        ' 0.7, and the center card's minimum width drops from 230 to 140 scaled units without side
        ' cards; for example, contentScale 1.0 with side cards gives min 230, max 450 and max
        ' height 194.
        Return New DRAVOLIOContentCarouselLayoutPlan(
            resolvedProfile,
            contentInsetPx:=Values.ContentCarouselTokens.PaddingDip * chromeScale,
            headerHeightPx:=If(showHeader, Values.ContentCarouselTokens.HeaderHeightDip * chromeScale, 0.0F),
            stageGapPx:=Values.ContentCarouselTokens.StageGapDip * gapScale,
            footerHeightPx:=If(showFooter, Values.ContentCarouselTokens.FooterHeightDip * chromeScale, 0.0F),
            cardRadiusPx:=Values.ContentCarouselTokens.CardRadiusDip * chromeScale,
            cardPaddingPx:=Values.ContentCarouselTokens.CardPaddingDip * chromeScale,
            sideCardScale:=If(resolvedProfile.Mode = DRAVOLIOResponsiveLayoutMode.Dense, 0.7F, Values.ContentCarouselTokens.SideCardScale),
            sideCardEdgeInsetPx:=14.0F * gapScale,
            centerCardMaxWidthPx:=450.0F * contentScale,
            centerCardMinWidthPx:=(If(showSideCards, 230.0F, 140.0F)) * contentScale,
            centerCardMaxHeightPx:=194.0F * contentScale,
            navButtonSizePx:=Values.ContentCarouselTokens.NavButtonSizeDip * chromeScale,
            navButtonRadiusPx:=Values.ContentCarouselTokens.NavButtonRadiusDip * chromeScale,
            navButtonInsetPx:=14.0F * gapScale,
            indicatorSizePx:=Values.ContentCarouselTokens.IndicatorSizeDip * chromeScale,
            indicatorSelectedWidthPx:=Values.ContentCarouselTokens.IndicatorSelectedWidthDip * chromeScale,
            indicatorGapPx:=Values.ContentCarouselTokens.IndicatorGapDip * gapScale,
            maxVisibleIndicators:=maxIndicators,
            showHeader:=showHeader,
            showHeaderSummary:=showHeaderSummary,
            showFooter:=showFooter,
            showBoundaryText:=showBoundaryText,
            showSideCards:=showSideCards,
            showNavButtons:=showNavButtons,
            showSubtitle:=showSubtitle,
            showDetail:=showDetail)
    End Function

    ''' <summary>
    ''' Zero counts as missing here and gets the fallback, unlike in PositiveOrZero.
    ''' </summary>
    Private Shared Function PositiveOrDefault(value As Single, fallback As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
            Return fallback
        End If

        Return value
    End Function

    ''' <summary>
    ''' Zero is kept, while negative, NaN and infinite values collapse to zero.
    ''' </summary>
    Private Shared Function PositiveOrZero(value As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
            Return 0.0F
        End If

        Return value
    End Function
End Class
End Namespace
