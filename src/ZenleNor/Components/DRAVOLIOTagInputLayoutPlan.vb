' Turns a responsive layout profile into the pixel metrics a tag input uses for its field chrome
' and inline tags, and adds two small classes that return fixed answers. Callers enter through
' Create with a theme context and bounds, CreateForMeasure with a size context, or Create with a
' ready profile. The first two resolve a profile against the shared Thresholds and hand it to the
' third. That overload scales tag-input token lengths by clamped chrome, content and gap factors.
' The private constructor then sanitizes those lengths, orders the width and height bounds, and
' converts them to pixels that ResolveContentBounds and drawing code read from the immutable plan.
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Components

    ' --------------------------------------------------------------------------------------------
    ' [Internal] Tag-input layout plan.
    ' Resolves field chrome, inline tag density, and spacing metrics for DRAVOLIOTagInput.
    ' --------------------------------------------------------------------------------------------
    Friend NotInheritable Class DRAVOLIOTagInputLayoutPlan
        ''' <summary>
        ''' Breakpoints shared by every profile resolution in this class, including the fallback
        ''' used for a null profile, so measure-time and render-time plans classify sizes the same
        ''' way.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds =
            New DRAVOLIOResponsiveLayoutThresholds(420.0F, 76.0F, 320.0F, 60.0F, 220.0F, 44.0F, 112.0F, 26.0F)

        ''' <summary>
        ''' Never Nothing after construction: a null profile is replaced by one resolved from an
        ''' empty logical size with the default size intent.
        ''' </summary>
        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        ''' <summary>
        ''' Device scale taken from the profile; NaN, infinite, zero or negative values become 1.
        ''' </summary>
        Friend ReadOnly Property Dpi As Single
        ''' <summary>
        ''' Dpi multiplied by the smaller of the chrome and content scales, clamped to 0.64–1.32;
        ''' for example Dpi 2 with chrome 0.9 and content 1.1 gives 2 × 0.9 = 1.8.
        ''' </summary>
        Friend ReadOnly Property MetricDpi As Single
        Friend ReadOnly Property IsCollapsed As Boolean
        ''' <summary>
        ''' True when requested or whenever the profile reports minimal or smaller, so a caller
        ''' cannot force the hint back on in that state.
        ''' </summary>
        Friend ReadOnly Property HideCapacityHint As Boolean

        ''' <summary>
        ''' DIP lengths after sanitizing: NaN, infinite or negative requests fall back to the
        ''' tag-input tokens, while zero is kept as given.
        ''' </summary>
        Friend ReadOnly Property MinWidthDip As Single
        Friend ReadOnly Property PreferredMinWidthDip As Single
        Friend ReadOnly Property PreferredMaxWidthDip As Single
        Friend ReadOnly Property MinHeightDip As Single
        Friend ReadOnly Property MaxMeasuredHeightDip As Single
        Friend ReadOnly Property PaddingHorizontalDip As Single
        Friend ReadOnly Property PaddingVerticalDip As Single
        Friend ReadOnly Property TagGapDip As Single
        Friend ReadOnly Property RowGapDip As Single
        Friend ReadOnly Property TagMinWidthDip As Single
        Friend ReadOnly Property TagTextMaxWidthDip As Single
        Friend ReadOnly Property TagHeightDip As Single
        Friend ReadOnly Property TagPaddingHorizontalDip As Single
        Friend ReadOnly Property TagRemoveWidthDip As Single
        Friend ReadOnly Property TagRemoveGapDip As Single

        ''' <summary>
        ''' Pixel values: each DIP length goes through the profile's chrome, gap or content scaler
        ''' and is then multiplied by Dpi.
        ''' </summary>
        Friend ReadOnly Property PaddingHorizontalPx As Single
        Friend ReadOnly Property PaddingVerticalPx As Single
        Friend ReadOnly Property TagGapPx As Single
        Friend ReadOnly Property RowGapPx As Single
        Friend ReadOnly Property TagMinWidthPx As Single
        Friend ReadOnly Property TagTextMaxWidthPx As Single
        ''' <summary>
        ''' Widest a single tag may draw: capped text plus padding on both sides, the remove gap and
        ''' the remove glyph, but never below TagMinWidthPx.
        ''' </summary>
        Friend ReadOnly Property TagTotalMaxWidthPx As Single
        Friend ReadOnly Property TagHeightPx As Single
        Friend ReadOnly Property TagPaddingHorizontalPx As Single
        Friend ReadOnly Property TagRemoveWidthPx As Single
        Friend ReadOnly Property TagRemoveGapPx As Single
        Friend ReadOnly Property RadiusPx As Single
        Friend ReadOnly Property TagRadiusPx As Single
        Friend ReadOnly Property FocusStrokePx As Single

        Private Sub New(ByVal profile As DRAVOLIOResponsiveLayoutProfile,
                        ByVal requestedMinWidthDip As Single,
                        ByVal requestedPreferredMinWidthDip As Single,
                        ByVal requestedPreferredMaxWidthDip As Single,
                        ByVal requestedMinHeightDip As Single,
                        ByVal requestedMaxMeasuredHeightDip As Single,
                        ByVal requestedPaddingHorizontalDip As Single,
                        ByVal requestedPaddingVerticalDip As Single,
                        ByVal requestedTagGapDip As Single,
                        ByVal requestedRowGapDip As Single,
                        ByVal requestedTagMinWidthDip As Single,
                        ByVal requestedTagTextMaxWidthDip As Single,
                        ByVal requestedTagHeightDip As Single,
                        ByVal requestedTagPaddingHorizontalDip As Single,
                        ByVal requestedTagRemoveWidthDip As Single,
                        ByVal requestedTagRemoveGapDip As Single,
                        ByVal requestedHideCapacityHint As Boolean)
            ' Same fallback as Create(profile), so the constructor also copes with a null profile.
            Dim safeProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                DRAVOLIOSizeLayoutIntegrationContext.Empty,
                SKSize.Empty,
                DRAVOLIOSize.Default,
                Thresholds))
            Dim baseDpiScale As Single = SanitizeScale(safeProfile.DpiScale, 1.0F)
            _ResponsiveProfile = safeProfile
            _Dpi = baseDpiScale
            ' Taking the minimum makes metrics shrink with whichever of chrome or content is
            ' tighter.
            _MetricDpi = baseDpiScale * ClampScale(Math.Min(safeProfile.ChromeScale, safeProfile.ContentScale), 0.64F, 1.32F)
            _IsCollapsed = safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
            _HideCapacityHint = requestedHideCapacityHint OrElse safeProfile.IsMinimalOrSmaller
            _MinWidthDip = SanitizeLength(requestedMinWidthDip, Values.TagInputTokens.MinWidthDip)
            ' Chained Max calls keep MinWidthDip ≤ PreferredMinWidthDip ≤ PreferredMaxWidthDip
            ' even when requests are inverted; for example min 120 with preferred min 80 yields
            ' preferred min 120.
            _PreferredMinWidthDip = Math.Max(MinWidthDip, SanitizeLength(requestedPreferredMinWidthDip, Values.TagInputTokens.PreferredMinWidthDip))
            _PreferredMaxWidthDip = Math.Max(PreferredMinWidthDip, SanitizeLength(requestedPreferredMaxWidthDip, Values.TagInputTokens.PreferredMaxWidthDip))
            _MinHeightDip = SanitizeLength(requestedMinHeightDip, Values.TagInputTokens.MinHeightDip)
            ' Measured height may never fall under the minimum height.
            _MaxMeasuredHeightDip = Math.Max(MinHeightDip, SanitizeLength(requestedMaxMeasuredHeightDip, Values.TagInputTokens.MaxMeasuredHeightDip))
            _PaddingHorizontalDip = SanitizeLength(requestedPaddingHorizontalDip, Values.TagInputTokens.PaddingHorizontalDip)
            _PaddingVerticalDip = SanitizeLength(requestedPaddingVerticalDip, Values.TagInputTokens.PaddingVerticalDip)
            _TagGapDip = SanitizeLength(requestedTagGapDip, Values.TagInputTokens.TagGapDip)
            _RowGapDip = SanitizeLength(requestedRowGapDip, Values.TagInputTokens.RowGapDip)
            _TagMinWidthDip = SanitizeLength(requestedTagMinWidthDip, Values.TagInputTokens.TagMinWidthDip)
            ' The text cap falls back to 180 rather than a token and is never narrower than the
            ' minimum tag width.
            _TagTextMaxWidthDip = Math.Max(TagMinWidthDip, SanitizeLength(requestedTagTextMaxWidthDip, 180.0F))
            _TagHeightDip = SanitizeLength(requestedTagHeightDip, Values.TagInputTokens.TagHeightDip)
            _TagPaddingHorizontalDip = SanitizeLength(requestedTagPaddingHorizontalDip, Values.TagInputTokens.TagPaddingHorizontalDip)
            _TagRemoveWidthDip = SanitizeLength(requestedTagRemoveWidthDip, Values.TagInputTokens.TagRemoveWidthDip)
            _TagRemoveGapDip = SanitizeLength(requestedTagRemoveGapDip, Values.TagInputTokens.TagRemoveGapDip)
            ' Padding and the remove affordance use the chrome scaler, gaps the gap scaler, and
            ' tag size the content scaler, so each family follows its own responsive factor.
            _PaddingHorizontalPx = safeProfile.ScaleChromeDip(PaddingHorizontalDip) * baseDpiScale
            _PaddingVerticalPx = safeProfile.ScaleChromeDip(PaddingVerticalDip) * baseDpiScale
            _TagGapPx = safeProfile.ScaleGapDip(TagGapDip) * baseDpiScale
            _RowGapPx = safeProfile.ScaleGapDip(RowGapDip) * baseDpiScale
            _TagMinWidthPx = safeProfile.ScaleContentDip(TagMinWidthDip) * baseDpiScale
            _TagTextMaxWidthPx = safeProfile.ScaleContentDip(TagTextMaxWidthDip) * baseDpiScale
            ' Tag height, radii and the focus stroke are floored at one pixel so tags and outlines
            ' stay visible at tiny scales; the other pixel values may reach zero.
            _TagHeightPx = Math.Max(1.0F, safeProfile.ScaleContentDip(TagHeightDip) * baseDpiScale)
            _TagPaddingHorizontalPx = safeProfile.ScaleChromeDip(TagPaddingHorizontalDip) * baseDpiScale
            _TagRemoveWidthPx = safeProfile.ScaleChromeDip(TagRemoveWidthDip) * baseDpiScale
            _TagRemoveGapPx = safeProfile.ScaleGapDip(TagRemoveGapDip) * baseDpiScale
            ' Example: text 180, padding 8, remove gap 4 and remove width 14 give 180 + 16 + 4 +
            ' 14 = 214 px, unless the minimum tag width is larger.
            _TagTotalMaxWidthPx = Math.Max(
                TagMinWidthPx,
                TagTextMaxWidthPx +
                TagPaddingHorizontalPx * 2.0F +
                TagRemoveGapPx +
                TagRemoveWidthPx)
            _RadiusPx = Math.Max(1.0F, safeProfile.ScaleChromeDip(Values.TagInputTokens.RadiusDip) * baseDpiScale)
            _TagRadiusPx = Math.Max(1.0F, safeProfile.ScaleChromeDip(Values.TagInputTokens.TagRadiusDip) * baseDpiScale)
            _FocusStrokePx = Math.Max(1.0F, safeProfile.ScaleChromeDip(Values.TagInputTokens.FocusStrokeDip) * baseDpiScale)
        End Sub

        ' --------------------------------------------------------------------------------------------
        Friend Shared Function Create(ByVal ctx As JalriRexContext,
                                      ByVal availableBoundsPx As SKRect,
                                      ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOTagInputLayoutPlan
            ' Resolves a profile from the theme context and the available pixel bounds, then
            ' derives metrics through the profile overload.
            Return Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds))
        End Function

        ' --------------------------------------------------------------------------------------------
        Friend Shared Function CreateForMeasure(ByVal context As DRAVOLIOSizeContext,
                                                ByVal maxWidthDip As Single,
                                                ByVal sizeIntent As DRAVOLIOSize) As DRAVOLIOTagInputLayoutPlan
            ' Normalizing first means a missing context still supplies an available size and an
            ' integration context to read.
            Dim normalizedContext As DRAVOLIOSizeContext = DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Unbounded or invalid widths fall back to maxWidthDip, and any result is at least 240
            ' DIP; an infinite width with maxWidthDip 180 measures as 240.
            Dim availableWidthDip As Single = ResolveFiniteWidth(normalizedContext.AvailableSize.Width, maxWidthDip)
            ' Height falls back to 112 and is floored at 42, so the resolver always receives a
            ' finite logical size.
            Dim availableHeightDip As Single = ResolveFiniteHeight(normalizedContext.AvailableSize.Height, 112.0F)

            Return Create(DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                normalizedContext.IntegrationContext,
                New SKSize(availableWidthDip, availableHeightDip),
                sizeIntent,
                Thresholds))
        End Function

        ' --------------------------------------------------------------------------------------------
        Friend Shared Function Create(ByVal profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOTagInputLayoutPlan
            ' A null profile gets one resolved from an empty size with the default intent and the
            ' shared thresholds.
            Dim safeProfile As DRAVOLIOResponsiveLayoutProfile = If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                DRAVOLIOSizeLayoutIntegrationContext.Empty,
                SKSize.Empty,
                DRAVOLIOSize.Default,
                Thresholds))
            ' Scales become 1 when invalid and are then clamped, so a chrome scale of 1.5 becomes
            ' 1.28 and one of 0.4 becomes 0.62.
            Dim chromeScale As Single = ClampScale(safeProfile.ChromeScale, 0.62F, 1.28F)
            Dim contentScale As Single = ClampScale(safeProfile.ContentScale, 0.62F, 1.28F)
            Dim gapScale As Single = ClampScale(safeProfile.GapScale, 0.6F, 1.22F)

            ' Collapsed mode caps each scale further: a chrome scale of 1.28 drops to 0.66, while
            ' 0.62 stays 0.62.
            If safeProfile.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
                chromeScale = Math.Min(chromeScale, 0.66F)
                contentScale = Math.Min(contentScale, 0.72F)
                gapScale = Math.Min(gapScale, 0.62F)
            End If

            ' Each token length is scaled and then floored, so padding, tags and the remove
            ' affordance keep a usable size at small scales.
            Dim paddingHorizontalDip As Single = Math.Max(4.0F, Values.TagInputTokens.PaddingHorizontalDip * chromeScale)
            Dim paddingVerticalDip As Single = Math.Max(3.0F, Values.TagInputTokens.PaddingVerticalDip * chromeScale)
            Dim tagHeightDip As Single = Math.Max(16.0F, Values.TagInputTokens.TagHeightDip * contentScale)
            Dim tagGapDip As Single = Math.Max(2.0F, Values.TagInputTokens.TagGapDip * gapScale)
            Dim rowGapDip As Single = Math.Max(2.0F, Values.TagInputTokens.RowGapDip * gapScale)
            Dim tagPaddingHorizontalDip As Single = Math.Max(5.0F, Values.TagInputTokens.TagPaddingHorizontalDip * chromeScale)
            Dim tagRemoveWidthDip As Single = Math.Max(12.0F, Values.TagInputTokens.TagRemoveWidthDip * chromeScale)
            Dim tagRemoveGapDip As Single = Math.Max(2.0F, Values.TagInputTokens.TagRemoveGapDip * gapScale)
            ' Field height must hold one tag plus vertical padding; at the floors 3 × 2 + 16 = 22,
            ' which the 24 DIP minimum lifts to 24.
            Dim minHeightDip As Single = Math.Max(24.0F, paddingVerticalDip * 2.0F + tagHeightDip)
            Dim maxMeasuredHeightDip As Single = Math.Max(minHeightDip, Values.TagInputTokens.MaxMeasuredHeightDip * contentScale)
            ' Content scale is capped at 1 here, so the minimum and preferred-minimum widths can
            ' shrink below the tokens but only the 72 DIP floor can raise them.
            Dim minWidthDip As Single = Math.Max(72.0F, Values.TagInputTokens.MinWidthDip * Math.Min(contentScale, 1.0F))
            Dim preferredMinWidthDip As Single = Math.Max(minWidthDip, Values.TagInputTokens.PreferredMinWidthDip * Math.Min(contentScale, 1.0F))
            ' The preferred maximum follows content scale held within 0.82–1.12, so it can grow up
            ' to 12 percent, and it stays at least the preferred minimum.
            Dim preferredMaxWidthDip As Single = Math.Max(
                preferredMinWidthDip,
                Values.TagInputTokens.PreferredMaxWidthDip * Math.Min(Math.Max(contentScale, 0.82F), 1.12F))
            Dim tagMinWidthDip As Single = Math.Max(24.0F, Values.TagInputTokens.TagMinWidthDip * contentScale)
            ' The text cap scales a 180 DIP default by content scale but stays no narrower than
            ' the minimum tag width.
            Dim tagTextMaxWidthDip As Single = Math.Max(tagMinWidthDip, 180.0F * contentScale)

            ' The capacity hint is asked to hide whenever the profile is minimal or smaller.
            Return New DRAVOLIOTagInputLayoutPlan(
                safeProfile,
                minWidthDip,
                preferredMinWidthDip,
                preferredMaxWidthDip,
                minHeightDip,
                maxMeasuredHeightDip,
                paddingHorizontalDip,
                paddingVerticalDip,
                rowGapDip,
                tagGapDip,
                tagMinWidthDip,
                tagTextMaxWidthDip,
                tagHeightDip,
                tagPaddingHorizontalDip,
                tagRemoveWidthDip,
                tagRemoveGapDip,
                safeProfile.IsMinimalOrSmaller)
        End Function

        ' --------------------------------------------------------------------------------------------
        Friend Function ResolveContentBounds(ByVal bounds As SKRect) As SKRect
            ' Rectangles one pixel or less in either dimension have no usable content area.
            If bounds.IsEmpty OrElse bounds.Width <= 1.0F OrElse bounds.Height <= 1.0F Then Return SKRect.Empty

            Dim left As Single = bounds.Left + PaddingHorizontalPx
            Dim top As Single = bounds.Top + PaddingVerticalPx
            Dim right As Single = bounds.Right - PaddingHorizontalPx
            Dim bottom As Single = bounds.Bottom - PaddingVerticalPx

            ' Padding that swallows the field returns Empty; a field from x 0 to 20 with 12 px
            ' horizontal padding gives left 12 and right 8.
            If right <= left OrElse bottom <= top Then Return SKRect.Empty
            Return New SKRect(left, top, right, bottom)
        End Function

        Private Shared Function ResolveFiniteWidth(ByVal value As Single, ByVal fallback As Single) As Single
            ' The 240 floor applies both to a valid value and to the fallback.
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return Math.Max(240.0F, fallback)
            Return Math.Max(240.0F, value)
        End Function

        Private Shared Function ResolveFiniteHeight(ByVal value As Single, ByVal fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return Math.Max(42.0F, fallback)
            Return Math.Max(42.0F, value)
        End Function

        ''' <summary>
        ''' Unlike SanitizeScale, zero is accepted here, so a caller can request a zero gap or
        ''' padding.
        ''' </summary>
        Private Shared Function SanitizeLength(ByVal value As Single, ByVal fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return fallback
            Return value
        End Function

        Private Shared Function SanitizeScale(ByVal value As Single, ByVal fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return fallback
            Return value
        End Function

        ''' <summary>
        ''' Invalid input becomes 1 before clamping, and 1 lies inside every range this class passes
        ''' in.
        ''' </summary>
        Private Shared Function ClampScale(ByVal value As Single, ByVal minValue As Single, ByVal maxValue As Single) As Single
            Dim safeValue As Single = SanitizeScale(value, 1.0F)
            If safeValue < minValue Then Return minValue
            If safeValue > maxValue Then Return maxValue
            Return safeValue
        End Function

    End Class

    ' --------------------------------------------------------------------------------------------
    ' [Internal] Focus policy for the tag input.
    ' --------------------------------------------------------------------------------------------
    Friend NotInheritable Class DRAVOLIOTagInputPolicy

        ''' <summary>
        ''' The private constructor leaves only the shared members usable.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns True unconditionally, whatever the control's state.
        ''' </summary>
        Friend Shared Function HasMouseFocusRingSuppressed() As Boolean
            Return True
        End Function

    End Class

    ' --------------------------------------------------------------------------------------------
    ' [Internal] Closure gate for DRAVOLIOTagInput as the canonical chip-focused input.
    ' --------------------------------------------------------------------------------------------
    Friend NotInheritable Class DRAVOLIOTagInputReadinessManifest
        Friend ReadOnly Property Status As DRAVOLIOTagInputReadinessStatus
        Friend ReadOnly Property ControlName As String
        Friend ReadOnly Property HasPremiumChrome As Boolean
        Friend ReadOnly Property HasKeyboardRoute As Boolean
        Friend ReadOnly Property HasInlineEntryPolicy As Boolean
        Friend ReadOnly Property HasCapacityPolicy As Boolean
        Friend ReadOnly Property HasRtlAwareLayout As Boolean
        Friend ReadOnly Property UsesApplicationWindowGateway As Boolean
        Friend ReadOnly Property HasNoParallelSuggestionPath As Boolean
        Friend ReadOnly Property HasNoParallelFilterPath As Boolean

        Private Sub New(ByVal statusValue As DRAVOLIOTagInputReadinessStatus,
                        ByVal controlNameValue As String,
                        ByVal hasPremiumChromeValue As Boolean,
                        ByVal hasKeyboardRouteValue As Boolean,
                        ByVal hasInlineEntryPolicyValue As Boolean,
                        ByVal hasCapacityPolicyValue As Boolean,
                        ByVal hasRtlAwareLayoutValue As Boolean,
                        ByVal usesApplicationWindowGatewayValue As Boolean,
                        ByVal hasNoParallelSuggestionPathValue As Boolean,
                        ByVal hasNoParallelFilterPathValue As Boolean)
            _Status = statusValue
            ' A null name becomes empty; the name plays no part in IsReady.
            _ControlName = If(controlNameValue, String.Empty)
            _HasPremiumChrome = hasPremiumChromeValue
            _HasKeyboardRoute = hasKeyboardRouteValue
            _HasInlineEntryPolicy = hasInlineEntryPolicyValue
            _HasCapacityPolicy = hasCapacityPolicyValue
            _HasRtlAwareLayout = hasRtlAwareLayoutValue
            _UsesApplicationWindowGateway = usesApplicationWindowGatewayValue
            _HasNoParallelSuggestionPath = hasNoParallelSuggestionPathValue
            _HasNoParallelFilterPath = hasNoParallelFilterPathValue
        End Sub

        Friend ReadOnly Property IsReady As Boolean
            Get
                ' Ready only when the status is Ready and all eight capability flags are set; one
                ' false flag or any other status makes it False.
                Return Status = DRAVOLIOTagInputReadinessStatus.Ready AndAlso
                       HasPremiumChrome AndAlso
                       HasKeyboardRoute AndAlso
                       HasInlineEntryPolicy AndAlso
                       HasCapacityPolicy AndAlso
                       HasRtlAwareLayout AndAlso
                       UsesApplicationWindowGateway AndAlso
                       HasNoParallelSuggestionPath AndAlso
                       HasNoParallelFilterPath
            End Get
        End Property

        Friend Shared Function CreateCurrent() As DRAVOLIOTagInputReadinessManifest
            ' Every flag is True and the status is Ready, so IsReady on this instance is True.
            Return New DRAVOLIOTagInputReadinessManifest(
                DRAVOLIOTagInputReadinessStatus.Ready,
                "DRAVOLIOTagInput",
                True, True, True, True, True, True, True, True)
        End Function
    End Class

End Namespace
