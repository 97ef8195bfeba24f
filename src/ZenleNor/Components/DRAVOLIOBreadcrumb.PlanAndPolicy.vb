Imports SkiaSharp
Imports ZenleNor.Layout
Imports ZenleNor.Localization
Imports ZenleNor.Theming

Namespace ZenleNor.Components

    ''' <summary>
    ''' Holds pixel metrics taken from one responsive profile. Every field is set once in the
    ''' private constructor and then only read, so a plan is a fixed snapshot. A caller gets one
    ''' through Create and builds a new plan when bounds, theme or size intent change.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOBreadcrumbLayoutPlan
        ''' <summary>
        ''' This is the profile actually used, which is the fallback profile when the constructor
        ''' received Nothing.
        ''' </summary>
        Private _ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Private _Dpi As Single
        ''' <summary>
        ''' This is DpiScale multiplied by a clamped ContentScale. For example, DpiScale 2 with
        ''' ContentScale 1.5 clamps to 1.24 and gives 2.48, while ContentScale 0 or NaN becomes 1
        ''' and gives 2.
        ''' </summary>
        Private _MetricDpi As Single
        Private _PaddingHorizontalPx As Single
        Private _PaddingVerticalPx As Single
        Private _ItemPaddingHorizontalPx As Single
        Private _SeparatorWidthPx As Single
        Private _SeparatorGapPx As Single
        Private _ItemRadiusPx As Single
        Private _FocusInflatePx As Single
        Private _FocusStrokePx As Single
        ''' <summary>
        ''' Copied from the profile's IsCollapsed flag. Callers read it to decide whether only the
        ''' tail of the path is shown.
        ''' </summary>
        Private _CollapseToTailOnly As Boolean

        ''' <summary>
        ''' These eight breakpoint values are shared by both resolver calls in this class, so the
        ''' theme-derived profile and the fallback profile are judged against the same limits.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New DRAVOLIOResponsiveLayoutThresholds(360.0F, 36.0F, 260.0F, 30.0F, 170.0F, 24.0F, 88.0F, 16.0F)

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

        Friend ReadOnly Property ItemPaddingHorizontalPx As Single
            Get
                Return _ItemPaddingHorizontalPx
            End Get
        End Property

        Friend ReadOnly Property SeparatorWidthPx As Single
            Get
                Return _SeparatorWidthPx
            End Get
        End Property

        Friend ReadOnly Property SeparatorGapPx As Single
            Get
                Return _SeparatorGapPx
            End Get
        End Property

        Friend ReadOnly Property ItemRadiusPx As Single
            Get
                Return _ItemRadiusPx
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

        Friend ReadOnly Property CollapseToTailOnly As Boolean
            Get
                Return _CollapseToTailOnly
            End Get
        End Property

        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile)
            ' A Nothing profile is replaced by one resolved from an empty context, an empty size
            ' and the default size intent, using the same Thresholds. The field reads below then
            ' come from that fallback instead of a null profile.
            Dim activeProfile As DRAVOLIOResponsiveLayoutProfile =
                If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SKSize.Empty,
                    DRAVOLIOSize.[Default],
                    Thresholds))

            _ResponsiveProfile = activeProfile
            _Dpi = activeProfile.DpiScale
            _MetricDpi = activeProfile.DpiScale * Clamp(activeProfile.ContentScale, 0.64F, 1.24F)
            ' Each token goes through a different profile conversion. Paddings and radius use the
            ' chrome scale, separator width uses the content scale, and gaps use the gap scale, so
            ' they can scale independently.
            _PaddingHorizontalPx = activeProfile.ChromeDipToPx(Values.BreadcrumbTokens.PaddingHorizontalDip)
            _PaddingVerticalPx = activeProfile.ChromeDipToPx(Values.BreadcrumbTokens.PaddingVerticalDip)
            _ItemPaddingHorizontalPx = activeProfile.ChromeDipToPx(Values.BreadcrumbTokens.ItemPaddingHorizontalDip)
            _SeparatorWidthPx = activeProfile.ContentDipToPx(Values.BreadcrumbTokens.SeparatorWidthDip)
            _SeparatorGapPx = activeProfile.GapDipToPx(Values.BreadcrumbTokens.SeparatorGapDip)
            ' The radius has a floor of 3 units per DpiScale. At DpiScale 1.5 it is at least 4.5
            ' px even when the token converts to less.
            _ItemRadiusPx = Math.Max(3.0F * activeProfile.DpiScale, activeProfile.ChromeDipToPx(Values.BreadcrumbTokens.ItemRadiusDip))
            ' The focus inflation is the gap-scaled value of one DIP, but never below half of
            ' DpiScale.
            _FocusInflatePx = Math.Max(0.5F * activeProfile.DpiScale, activeProfile.GapDipToPx(1.0F))
            ' The stroke floor is a flat 1 px that does not depend on DPI, so the focus outline is
            ' never thinner than one pixel.
            _FocusStrokePx = Math.Max(1.0F, activeProfile.ChromeDipToPx(Values.BreadcrumbTokens.FocusStrokeDip))
            _CollapseToTailOnly = activeProfile.IsCollapsed
        End Sub

        ''' <summary>
        ''' Resolves the profile from the theme context, available bounds and size intent with the
        ''' shared Thresholds. If the resolver returns Nothing, the constructor falls back to the
        ''' default profile.
        ''' </summary>
        Friend Shared Function Create(ctx As JalriRexContext, availableBoundsPx As SKRect, sizeIntent As DRAVOLIOSize) As DRAVOLIOBreadcrumbLayoutPlan
            Return New DRAVOLIOBreadcrumbLayoutPlan(
                DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds))
        End Function

        ''' <summary>
        ''' Non-finite or non-positive input becomes 1.0 instead of minValue, and 1.0 lies inside
        ''' the range used here. For example, -0.2 gives 1.0, 0.5 gives 0.64 and 2.0 gives 1.24.
        ''' </summary>
        Private Shared Function Clamp(value As Single, minValue As Single, maxValue As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0F Then
                Return 1.0F
            End If

            If value < minValue Then Return minValue
            If value > maxValue Then Return maxValue
            Return value
        End Function
    End Class

    ''' <summary>
    ''' Stateless shared helpers that normalize breadcrumb text, indexes and counts. The private
    ''' constructor prevents creating instances.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOBreadcrumbPathPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Nothing becomes an empty string. The text is trimmed first and then cut to at most 72
        ''' characters, so trimming decides what counts toward the limit.
        ''' </summary>
        Friend Shared Function NormalizeItemText(value As String) As String
            Dim text As String = If(value, String.Empty).Trim()
            If text.Length > 72 Then
                text = text.Substring(0, 72)
            End If

            Return text
        End Function

        ''' <summary>
        ''' Nothing, empty or whitespace-only input falls back to "›". Longer separators keep only
        ''' their first three characters after trimming.
        ''' </summary>
        Friend Shared Function NormalizeSeparatorText(value As String) As String
            Dim text As String = If(value, String.Empty).Trim()
            If text.Length = 0 Then
                Return "›"
            End If

            If text.Length > 3 Then
                text = text.Substring(0, 3)
            End If

            Return text
        End Function

        ''' <summary>
        ''' Both out-of-range directions pick the last item, including negative values, which would
        ''' otherwise suggest "nothing selected". With 5 items, -1 gives 4, 9 gives 4 and 2 stays 2.
        ''' With no items the result is -1.
        ''' </summary>
        Friend Shared Function NormalizeSelectedIndex(value As Integer, itemCount As Integer) As Integer
            If itemCount <= 0 Then
                Return -1
            End If

            If value < 0 Then
                Return itemCount - 1
            End If

            If value >= itemCount Then
                Return itemCount - 1
            End If

            Return value
        End Function

        ''' <summary>
        ''' The current index is normalized first, then moved by delta, then clamped without
        ''' wrapping. With 5 items, current -1 and delta +1 give 4 + 1 = 5, which clamps to 4.
        ''' Current 0 with delta -3 stays 0.
        ''' </summary>
        Friend Shared Function ResolveMoveIndex(currentIndex As Integer, delta As Integer, itemCount As Integer) As Integer
            If itemCount <= 0 Then
                Return -1
            End If

            Dim resolvedIndex As Integer = NormalizeSelectedIndex(currentIndex, itemCount) + delta
            If resolvedIndex < 0 Then resolvedIndex = 0
            If resolvedIndex >= itemCount Then resolvedIndex = itemCount - 1
            Return resolvedIndex
        End Function

        ''' <summary>
        ''' The direction comes from the localization layer's current setting, not from the
        ''' breadcrumb's own state.
        ''' </summary>
        Friend Shared Function ResolveRightToLeft() As Boolean
            Return DRAVOLIOLocalization.IsCurrentRightToLeft()
        End Function

        ''' <summary>
        ''' Only the default "›" is mirrored to "‹", and custom separators pass through unchanged.
        ''' Because normalization runs first, a blank separator in right-to-left mode also becomes
        ''' "‹".
        ''' </summary>
        Friend Shared Function ResolveSeparatorForDirection(separatorText As String, isRtl As Boolean) As String
            Dim normalized As String = NormalizeSeparatorText(separatorText)
            If isRtl AndAlso String.Equals(normalized, "›", StringComparison.Ordinal) Then
                Return "‹"
            End If

            Return normalized
        End Function

        ''' <summary>
        ''' Negative counts become 0 and counts above 16 are capped. For example, 20 gives 16.
        ''' </summary>
        Friend Shared Function NormalizeSegmentCount(count As Integer) As Integer
            If count < 0 Then
                Return 0
            End If

            Return Math.Min(count, 16)
        End Function

        ''' <summary>
        ''' This and the next property are constant flags that CreateCurrent copies into the
        ''' readiness manifest.
        ''' </summary>
        Friend Shared ReadOnly Property HasOverflowCollapsePolicy As Boolean
            Get
                Return True
            End Get
        End Property

        Friend Shared ReadOnly Property HasNoRouterOrHistoryStack As Boolean
            Get
                Return True
            End Get
        End Property
    End Class

    ''' <summary>
    ''' An immutable record of readiness flags fixed at construction. IsReady reduces them to one
    ''' answer.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOBreadcrumbReadinessManifest
        Private _Status As DRAVOLIOBreadcrumbReadinessStatus
        Private _HasPathPolicy As Boolean
        Private _HasOverflowCollapsePolicy As Boolean
        Private _HasRtlPolicy As Boolean
        Private _RouterOrHistoryStackAbsent As Boolean
        Private _MenuOrPopupPathAbsent As Boolean

        Private Sub New(status As DRAVOLIOBreadcrumbReadinessStatus,
                        hasPathPolicy As Boolean,
                        hasOverflowCollapsePolicy As Boolean,
                        hasRtlPolicy As Boolean,
                        routerOrHistoryStackAbsent As Boolean,
                        menuOrPopupPathAbsent As Boolean)
            _Status = status
            _HasPathPolicy = hasPathPolicy
            _HasOverflowCollapsePolicy = hasOverflowCollapsePolicy
            _HasRtlPolicy = hasRtlPolicy
            _RouterOrHistoryStackAbsent = routerOrHistoryStackAbsent
            _MenuOrPopupPathAbsent = menuOrPopupPathAbsent
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOBreadcrumbReadinessStatus
            Get
                Return _Status
            End Get
        End Property

        Friend ReadOnly Property HasPathPolicy As Boolean
            Get
                Return _HasPathPolicy
            End Get
        End Property

        Friend ReadOnly Property HasOverflowCollapsePolicy As Boolean
            Get
                Return _HasOverflowCollapsePolicy
            End Get
        End Property

        Friend ReadOnly Property HasRtlPolicy As Boolean
            Get
                Return _HasRtlPolicy
            End Get
        End Property

        Friend ReadOnly Property RouterOrHistoryStackAbsent As Boolean
            Get
                Return _RouterOrHistoryStackAbsent
            End Get
        End Property

        Friend ReadOnly Property MenuOrPopupPathAbsent As Boolean
            Get
                Return _MenuOrPopupPathAbsent
            End Get
        End Property

        Friend ReadOnly Property IsReady As Boolean
            Get
                ' The status must be Ready and all five flags must be True. Any single False makes
                ' the breadcrumb not ready.
                Return Status = DRAVOLIOBreadcrumbReadinessStatus.Ready AndAlso
                       HasPathPolicy AndAlso
                       HasOverflowCollapsePolicy AndAlso
                       HasRtlPolicy AndAlso
                       RouterOrHistoryStackAbsent AndAlso
                       MenuOrPopupPathAbsent
            End Get
        End Property

        ''' <summary>
        ''' Fills three flags with literal True and two from the path policy's constant properties.
        ''' With the shown values, every flag is True and the status is Ready, so IsReady is True
        ''' for the returned manifest.
        ''' </summary>
        Friend Shared Function CreateCurrent() As DRAVOLIOBreadcrumbReadinessManifest
            Return New DRAVOLIOBreadcrumbReadinessManifest(
                DRAVOLIOBreadcrumbReadinessStatus.Ready,
                True,
                DRAVOLIOBreadcrumbPathPolicy.HasOverflowCollapsePolicy,
                True,
                DRAVOLIOBreadcrumbPathPolicy.HasNoRouterOrHistoryStack,
                True)
        End Function
    End Class

End Namespace
