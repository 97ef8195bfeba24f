' Builds an immutable set of expander layout metrics from a responsive layout profile. The two
' factories differ only in how they get that profile. Create resolves it from a theme context and
' pixel bounds. CreateForLogical resolves it from a DIP size, using an integration context made
' from the current runtime size profile at scale 1.0. Both pass the shared Thresholds. The
' constructor clamps the profile's chrome, gap and content scales, then multiplies the expander
' tokens by them. Members ending in Px also include the DPI scale, while members ending in Dip
' carry only the responsive scale.
Imports SkiaSharp
Imports ZenleNor.General
Imports ZenleNor.Layout
Imports ZenleNor.Theming

Namespace ZenleNor.Controls
''' <summary>
''' Responsive diagnostics and padding plan for <see cref="DRAVOLIO.Expander"/>.
''' </summary>
Friend NotInheritable Class DRAVOLIOExpanderLayoutPlan

    ''' <summary>
    ''' Canonical responsive thresholds for the expander layout diagnostic.
    ''' </summary>
    Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds =
        New DRAVOLIOResponsiveLayoutThresholds(
            320.0F,
            180.0F,
            240.0F,
            130.0F,
            160.0F,
            78.0F,
            84.0F,
            36.0F)

    ''' <summary>
    ''' All values are fixed in the private constructor, so a plan never changes after creation and
    ''' a new plan is needed when bounds, theme or size intent change.
    ''' </summary>
    Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
    Friend ReadOnly Property Dpi As Single
    Friend ReadOnly Property HeaderHeightPx As Single
    Friend ReadOnly Property HeaderHeightDip As Single
    Friend ReadOnly Property HeaderPaddingLeftPx As Single
    Friend ReadOnly Property HeaderPaddingRightPx As Single
    Friend ReadOnly Property GlyphSlotPx As Single
    Friend ReadOnly Property GlyphTextGapPx As Single
    Friend ReadOnly Property GlyphSizePx As Single
    Friend ReadOnly Property GlyphStrokePx As Single
    Friend ReadOnly Property PaddingLeftDip As Single
    Friend ReadOnly Property PaddingTopDip As Single
    Friend ReadOnly Property PaddingRightDip As Single
    Friend ReadOnly Property PaddingBottomDip As Single
    Friend ReadOnly Property SeparatorInsetPx As Single
    Friend ReadOnly Property SeparatorStrokePx As Single

    ''' <summary>
    ''' Passing Nothing is allowed: the plan then falls back to a profile built from an empty
    ''' integration context, an empty size and the default size intent.
    ''' </summary>
    Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile)
        Dim resolvedProfile As DRAVOLIOResponsiveLayoutProfile =
            If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                DRAVOLIOSizeLayoutIntegrationContext.Empty,
                SKSize.Empty,
                DRAVOLIOSize.Default,
                Thresholds))

        ' Each scale is clamped separately so a bad or extreme profile value cannot collapse or
        ' blow up the chrome. For example, a ChromeScale of 1.4 becomes 1.26, and 0 or NaN becomes
        ' 1.0.
        Dim chromeScale As Single = Clamp(resolvedProfile.ChromeScale, 0.64F, 1.26F)
        Dim gapScale As Single = Clamp(resolvedProfile.GapScale, 0.5F, 1.18F)
        Dim contentScale As Single = Clamp(resolvedProfile.ContentScale, 0.64F, 1.22F)

        Me.ResponsiveProfile = resolvedProfile
        Me.Dpi = resolvedProfile.DpiScale
        Me.HeaderHeightDip = Values.ExpanderTokens.HeaderHeightDip * chromeScale
        ' The header never drops below 22 DIP in pixels. With DpiScale 2 and a scaled token height
        ' of 20 DIP, this gives Max(44, 40) = 44.
        Me.HeaderHeightPx = Math.Max(22.0F * resolvedProfile.DpiScale, HeaderHeightDip * resolvedProfile.DpiScale)
        Me.HeaderPaddingLeftPx = Values.ExpanderTokens.HeaderPaddingLeftDip * resolvedProfile.DpiScale * chromeScale
        Me.HeaderPaddingRightPx = Values.ExpanderTokens.HeaderPaddingRightDip * resolvedProfile.DpiScale * chromeScale
        Me.GlyphSlotPx = Values.ExpanderTokens.GlyphSlotDip * resolvedProfile.DpiScale * contentScale
        Me.GlyphTextGapPx = Values.ExpanderTokens.GlyphTextGapDip * resolvedProfile.DpiScale * gapScale
        ' The glyph has a 6 DIP floor so it stays visible at the smallest content scale.
        Me.GlyphSizePx = Math.Max(6.0F * resolvedProfile.DpiScale, Values.ExpanderTokens.GlyphSizeDip * resolvedProfile.DpiScale * contentScale)
        ' Strokes are floored at one physical pixel rather than one DIP, so thin lines never
        ' render below a full device pixel.
        Me.GlyphStrokePx = Math.Max(1.0F, Values.ExpanderTokens.GlyphStrokeDip * resolvedProfile.DpiScale * chromeScale)
        ' Content padding stays in DIP and takes only the chrome scale; converting it to device
        ' pixels is left to whoever consumes these values.
        Me.PaddingLeftDip = Values.ExpanderTokens.PaddingLeftDip * chromeScale
        Me.PaddingTopDip = Values.ExpanderTokens.PaddingTopDip * chromeScale
        Me.PaddingRightDip = Values.ExpanderTokens.PaddingRightDip * chromeScale
        Me.PaddingBottomDip = Values.ExpanderTokens.PaddingBottomDip * chromeScale
        Me.SeparatorInsetPx = Values.ExpanderTokens.SeparatorInsetDip * resolvedProfile.DpiScale * gapScale
        Me.SeparatorStrokePx = Math.Max(1.0F, Values.ExpanderTokens.SeparatorStrokeDip * resolvedProfile.DpiScale * chromeScale)
    End Sub

    ''' <summary>
    ''' Creates an expander layout plan from a visual theme context.
    ''' </summary>
    Friend Shared Function Create(
            ctx As JalriRexContext,
            availableBoundsPx As SkiaSharp.SKRect,
            sizeIntent As DRAVOLIOSize) As DRAVOLIOExpanderLayoutPlan
        ' Theme-based path: the resolver receives the theme context and pixel bounds directly.
        Return New DRAVOLIOExpanderLayoutPlan(
            DRAVOLIOResponsiveLayoutResolver.FromTheme(ctx, availableBoundsPx, sizeIntent, Thresholds))
    End Function

    ''' <summary>
    ''' Creates a bounds-free diagnostic expander layout plan from logical DIP
    ''' availability.
    ''' </summary>
    Friend Shared Function CreateForLogical(
            availableSizeDip As SkiaSharp.SKSize,
            sizeIntent As DRAVOLIOSize) As DRAVOLIOExpanderLayoutPlan
        ' Uses a fixed scale of 1.0 and passes Nothing for the other two arguments, so the result
        ' depends only on logical size, size intent and the current runtime size profile.
        Dim context As DRAVOLIOSizeLayoutIntegrationContext =
            DRAVOLIOSizeLayoutIntegrationGateway.Create(
                Nothing,
                DRAVOLIORuntimeSizeProfileService.Current,
                1.0F,
                Nothing)

        Return New DRAVOLIOExpanderLayoutPlan(
            DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                context,
                availableSizeDip,
                sizeIntent,
                Thresholds))
    End Function

    ''' <summary>
    ''' Any non-finite or non-positive input yields 1.0 instead of minValue. Each range used in this
    ''' class contains 1.0, so the fallback always lies within bounds.
    ''' </summary>
    Private Shared Function Clamp(value As Single, minValue As Single, maxValue As Single) As Single

        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
            Return 1.0F
        End If

        If value < minValue Then
            Return minValue
        End If

        If value > maxValue Then
            Return maxValue
        End If

        Return value

    End Function

End Class
End Namespace
