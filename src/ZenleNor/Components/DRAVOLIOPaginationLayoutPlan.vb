' Converts a responsive layout profile into fixed pixel measurements for drawing the pagination
' control. Create resolves a profile from the theme context, available bounds and size intent
' using the shared Thresholds, then passes it to the private constructor. The constructor computes
' every value once. Most sizes go through the profile's chrome, gap or content conversion and are
' then raised to a DPI-scaled floor. The plan cannot change after construction, so new bounds,
' size intent or theme need a new plan from Create.
Option Strict On
Option Explicit On
Option Infer Off

Imports SkiaSharp
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Components
''' <summary>
''' Frozen layout plan for the pagination control. It is resolved from a responsive
''' layout profile and exposes the padding, node, radius and focus-ring geometry in pixels.
''' </summary>
Friend NotInheritable Class DRAVOLIOPaginationLayoutPlan
    ''' <summary>
    ''' Size thresholds used to resolve the pagination responsive profile.
    ''' </summary>
    Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(
        420.0F,
        40.0F,
        320.0F,
        34.0F,
        220.0F,
        28.0F,
        132.0F,
        20.0F)

    ''' <summary>
    ''' Only the constructor assigns these fields and no member writes them afterward, which keeps
    ''' the plan frozen.
    ''' </summary>
    Private _ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Private _Dpi As Single
    Private _MetricDpi As Single
    Private _PaddingHorizontalPx As Single
    Private _PaddingVerticalPx As Single
    Private _NodeGapPx As Single
    Private _NodePaddingHorizontalPx As Single
    Private _NodeMinWidthPx As Single
    Private _NavigationNodeWidthPx As Single
    Private _SummaryNodeMinWidthPx As Single
    Private _NodeRadiusPx As Single
    Private _FocusInflatePx As Single
    Private _FocusStrokePx As Single
    Private _PreferCompactNodes As Boolean
    Private _CollapseNodes As Boolean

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

    Friend ReadOnly Property PaddingHorizontalPx As Single
        Get
            Return _PaddingHorizontalPx
        End Get
    End Property

    Friend ReadOnly Property PaddingVerticalPx As Single
        Get
            Return _PaddingVerticalPx
        End Get
    End Property

    Friend ReadOnly Property NodeGapPx As Single
        Get
            Return _NodeGapPx
        End Get
    End Property

    Friend ReadOnly Property NodePaddingHorizontalPx As Single
        Get
            Return _NodePaddingHorizontalPx
        End Get
    End Property

    Friend ReadOnly Property NodeMinWidthPx As Single
        Get
            Return _NodeMinWidthPx
        End Get
    End Property

    Friend ReadOnly Property NavigationNodeWidthPx As Single
        Get
            Return _NavigationNodeWidthPx
        End Get
    End Property

    Friend ReadOnly Property SummaryNodeMinWidthPx As Single
        Get
            Return _SummaryNodeMinWidthPx
        End Get
    End Property

    Friend ReadOnly Property NodeRadiusPx As Single
        Get
            Return _NodeRadiusPx
        End Get
    End Property

    Friend ReadOnly Property FocusInflatePx As Single
        Get
            Return _FocusInflatePx
        End Get
    End Property

    Friend ReadOnly Property FocusStrokePx As Single
        Get
            Return _FocusStrokePx
        End Get
    End Property

    Friend ReadOnly Property PreferCompactNodes As Boolean
        Get
            Return _PreferCompactNodes
        End Get
    End Property

    Friend ReadOnly Property CollapseNodes As Boolean
        Get
            Return _CollapseNodes
        End Get
    End Property

    ''' <summary>
    ''' If profile is Nothing, a fallback profile is resolved from an empty context, an empty size
    ''' and the default size intent with the same Thresholds, so every field below is still derived
    ''' from a resolved profile.
    ''' </summary>
    Private Sub New(ByVal profile As DRAVOLIOResponsiveLayoutProfile)
        Dim resolved As DRAVOLIOResponsiveLayoutProfile = If(profile,
            DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                DRAVOLIOSizeLayoutIntegrationContext.Empty,
                SKSize.Empty,
                DRAVOLIOSize.Default,
                Thresholds))

        _ResponsiveProfile = resolved
        _Dpi = resolved.DpiScale
        ' The content scale is kept between 0.64 and 1.26 before it is multiplied by DPI: with
        ' DpiScale 1.5 and ContentScale 2.0 the clamp gives 1.26 and MetricDpi becomes 1.89, while
        ' a NaN or non-positive scale counts as 1.0 and gives 1.5.
        _MetricDpi = resolved.DpiScale * Clamp(resolved.ContentScale, 0.64F, 1.26F)
        _PaddingHorizontalPx = resolved.ChromeDipToPx(ZenleNor.Values.PaginationTokens.PaddingHorizontalDip)
        _PaddingVerticalPx = resolved.ChromeDipToPx(ZenleNor.Values.PaginationTokens.PaddingVerticalDip)
        _NodeGapPx = resolved.GapDipToPx(ZenleNor.Values.PaginationTokens.NodeGapDip)
        _NodePaddingHorizontalPx = resolved.ChromeDipToPx(ZenleNor.Values.PaginationTokens.NodePaddingHorizontalDip)
        ' Each minimum width is the larger of a DPI-scaled floor and the token converted by the
        ' content scale; at DpiScale 2 the node floor is 36 px, so a content conversion of 30 px
        ' is raised to 36.
        _NodeMinWidthPx = Math.Max(18.0F * resolved.DpiScale, resolved.ContentDipToPx(ZenleNor.Values.PaginationTokens.NodeMinWidthDip))
        _NavigationNodeWidthPx = Math.Max(20.0F * resolved.DpiScale, resolved.ContentDipToPx(ZenleNor.Values.PaginationTokens.NavigationNodeWidthDip))
        _SummaryNodeMinWidthPx = Math.Max(42.0F * resolved.DpiScale, resolved.ContentDipToPx(ZenleNor.Values.PaginationTokens.SummaryNodeMinWidthDip))
        _NodeRadiusPx = Math.Max(4.0F * resolved.DpiScale, resolved.ChromeDipToPx(ZenleNor.Values.PaginationTokens.NodeRadiusDip))
        ' The focus ring grows by at least half a DPI unit, for example 1 px at DpiScale 2, even
        ' when the 1 DIP gap conversion comes out smaller.
        _FocusInflatePx = Math.Max(0.5F * resolved.DpiScale, resolved.GapDipToPx(1.0F))
        ' This floor is a flat 1 px that is not scaled by DPI, so the focus outline keeps a
        ' visible width however small the chrome conversion gets.
        _FocusStrokePx = Math.Max(1.0F, resolved.ChromeDipToPx(ZenleNor.Values.PaginationTokens.FocusStrokeDip))
        _PreferCompactNodes = resolved.IsCompactOrSmaller
        _CollapseNodes = resolved.IsCollapsed
    End Sub

    Friend Shared Function Create(
        ByVal ctx As JalriRexContext,
        ByVal availableBoundsPx As SKRect,
        ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOPaginationLayoutPlan
        Return New DRAVOLIOPaginationLayoutPlan(
            DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds))
    End Function

    ''' <summary>
    ''' A NaN, infinite, zero or negative input returns 1.0 instead of minValue, so a ContentScale
    ''' of -3 becomes 1.0 rather than 0.64.
    ''' </summary>
    Private Shared Function Clamp(
        ByVal value As Single,
        ByVal minValue As Single,
        ByVal maxValue As Single) As Single
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
            Return 1.0F
        End If
        If value < minValue Then Return minValue
        If value > maxValue Then Return maxValue
        Return value
    End Function
End Class
End Namespace
