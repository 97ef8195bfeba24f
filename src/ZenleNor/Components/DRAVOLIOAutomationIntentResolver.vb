' Turns toolbar metrics given in DIPs into pixel values that are scaled and clamped by a
' responsive layout profile, derives a command-bar density profile and a readiness manifest from
' fixed thresholds, and defines three toolbar controls. DRAVOLIOToolbarLayoutPlan.Create resolves
' a profile or falls back to a default one, clamps its chrome, content and gap scales, multiplies
' each DIP input by DpiScale and a scale, and hands the results to a private constructor that
' floors them again. DRAVOLIOCommandBarPremiumReadinessManifest.CreateDefault reads
' ReadyForPremiumCommandBar from a DRAVOLIOCommandBarPremiumProfile to choose its status. The
' separator, the spacer and DRAVOLIOPathDisplayBox each measure through
' DRAVOLIOSizeResolver.FromMeasured with metrics from DRAVOLIOIntrinsicControlSizeMetrics, draw
' directly with SkiaSharp and opt out of pointer routing.
Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOToolbarLayoutPlan

        ''' <summary>
        ''' Shared by the FromTheme overload of Create and by both null-profile fallbacks, so every
        ''' plan's profile is resolved against the same eight threshold values.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As ZenleNor.Layout.DRAVOLIOResponsiveLayoutThresholds =
            New ZenleNor.Layout.DRAVOLIOResponsiveLayoutThresholds(360.0F, 44.0F, 260.0F, 36.0F, 180.0F, 28.0F, 96.0F, 18.0F)

        ''' <summary>
        ''' Private, so plans are built only through the Create overloads; it receives values
        ''' already converted to pixels and floors them once more, padding, inset and gap at 0 and
        ''' item height and corner radius at 1.
        ''' </summary>
        Private Sub New(
                profile As ZenleNor.Layout.DRAVOLIOResponsiveLayoutProfile,
                horizontalPaddingPx As Single,
                verticalInsetPx As Single,
                gapPx As Single,
                itemHeightPx As Single,
                cornerRadiusPx As Single)

            ' A null profile is replaced by one resolved from an empty integration context, an
            ' empty size and the default size intent against Thresholds, the same fallback Create
            ' uses, so the properties below always read from a real profile.
            Dim safeProfile As ZenleNor.Layout.DRAVOLIOResponsiveLayoutProfile = If(
                profile,
                ZenleNor.Layout.DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    ZenleNor.Layout.DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SkiaSharp.SKSize.Empty,
                    ZenleNor.Layout.DRAVOLIOSize.Default,
                    Thresholds))

            ResponsiveProfile = safeProfile
            Dpi = safeProfile.DpiScale
            ' DPI scale times the content scale clamped to 0.64..1.28, for example DpiScale 1.5
            ' with ContentScale 2.0 gives 1.5 * 1.28 = 1.92; it reads the profile's own
            ' ContentScale, not the 0.68 cap Create applies in collapsed mode.
            MetricDpi = safeProfile.DpiScale *
                System.Math.Max(0.64F, System.Math.Min(1.28F, safeProfile.ContentScale))
            Me.HorizontalPaddingPx = Math.Max(0.0F, horizontalPaddingPx)
            Me.VerticalInsetPx = Math.Max(0.0F, verticalInsetPx)
            Me.GapPx = Math.Max(0.0F, gapPx)
            Me.ItemHeightPx = Math.Max(1.0F, itemHeightPx)
            Me.CornerRadiusPx = Math.Max(1.0F, cornerRadiusPx)
            ' Copied from the profile's IsCollapsed flag, while Create decides its collapsed caps
            ' from Mode, so the two are read from different members of the profile.
            IsCollapsed = safeProfile.IsCollapsed
        End Sub

        Friend ReadOnly Property ResponsiveProfile As ZenleNor.Layout.DRAVOLIOResponsiveLayoutProfile

        Friend ReadOnly Property Dpi As Single

        Friend ReadOnly Property MetricDpi As Single

        Friend ReadOnly Property HorizontalPaddingPx As Single

        Friend ReadOnly Property VerticalInsetPx As Single

        Friend ReadOnly Property GapPx As Single

        Friend ReadOnly Property ItemHeightPx As Single

        Friend ReadOnly Property CornerRadiusPx As Single

        Friend ReadOnly Property IsCollapsed As Boolean

        ''' <summary>
        ''' Resolves the profile from the theme context, the available pixel bounds and the size
        ''' intent against Thresholds, then delegates to the profile overload for all scaling.
        ''' </summary>
        Friend Shared Function Create(
                ctx As ZenleNor.Theming.JalriRexContext,
                availableBoundsPx As SkiaSharp.SKRect,
                sizeIntent As ZenleNor.Layout.DRAVOLIOSize,
                horizontalPaddingDip As Single,
                verticalInsetDip As Single,
                gapDip As Single,
                itemHeightDip As Single) As DRAVOLIOToolbarLayoutPlan

            Return Create(
                ZenleNor.Layout.DRAVOLIOResponsiveLayoutResolver.FromTheme(
                    ctx,
                    availableBoundsPx,
                    sizeIntent,
                    Thresholds),
                horizontalPaddingDip,
                verticalInsetDip,
                gapDip,
                itemHeightDip)

        End Function

        Friend Shared Function Create(
                profile As ZenleNor.Layout.DRAVOLIOResponsiveLayoutProfile,
                horizontalPaddingDip As Single,
                verticalInsetDip As Single,
                gapDip As Single,
                itemHeightDip As Single) As DRAVOLIOToolbarLayoutPlan

            ' Same fallback as the constructor, needed here because the scale values below are
            ' read from the profile before the constructor runs.
            Dim safeProfile As ZenleNor.Layout.DRAVOLIOResponsiveLayoutProfile = If(
                profile,
                ZenleNor.Layout.DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    ZenleNor.Layout.DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SkiaSharp.SKSize.Empty,
                    ZenleNor.Layout.DRAVOLIOSize.Default,
                    Thresholds))
            ' Chrome and content scales are held to 0.64..1.28 and the gap scale to 0.5..1.24, so
            ' an extreme profile can shrink or grow spacing only within these bounds.
            Dim chromeScale As Single = System.Math.Max(
                0.64F,
                System.Math.Min(1.28F, safeProfile.ChromeScale))
            Dim contentScale As Single = System.Math.Max(
                0.64F,
                System.Math.Min(1.28F, safeProfile.ContentScale))
            Dim gapScale As Single = System.Math.Max(
                0.5F,
                System.Math.Min(1.24F, safeProfile.GapScale))

            ' Collapsed mode only lowers the scales further, chrome and content to at most 0.68
            ' and gap to at most 0.58; a scale already below a cap is left unchanged.
            If safeProfile.Mode = ZenleNor.Layout.DRAVOLIOResponsiveLayoutMode.Collapsed Then
                chromeScale = System.Math.Min(chromeScale, 0.68F)
                contentScale = System.Math.Min(contentScale, 0.68F)
                gapScale = System.Math.Min(gapScale, 0.58F)
            End If

            ' Item height is the sanitized DIP value times DpiScale times the content scale,
            ' floored at 8 DIP; for example 34 DIP at DpiScale 1.25 and content scale 0.68 gives
            ' 28.9 px, above the 10 px floor, and a NaN input sanitizes to 0 and yields exactly
            ' the 10 px floor.
            Dim resolvedItemHeightPx As Single = System.Math.Max(
                8.0F * safeProfile.DpiScale,
                SanitizeDip(itemHeightDip) * safeProfile.DpiScale * contentScale)
            ' Padding and inset follow the chrome scale and the gap follows the gap scale; the
            ' corner radius is 6 DIP times the chrome scale but never under 4 DIP, so at chrome
            ' scale 0.64 the product 3.84 DIP loses to the 4 DIP floor.
            Return New DRAVOLIOToolbarLayoutPlan(
                safeProfile,
                SanitizeDip(horizontalPaddingDip) * safeProfile.DpiScale * chromeScale,
                SanitizeDip(verticalInsetDip) * safeProfile.DpiScale * chromeScale,
                SanitizeDip(gapDip) * safeProfile.DpiScale * gapScale,
                resolvedItemHeightPx,
                System.Math.Max(4.0F * safeProfile.DpiScale, 6.0F * safeProfile.DpiScale * chromeScale))

        End Function

        ''' <summary>
        ''' Maps NaN, either infinity and negative values to 0, so each DIP factor fed into the
        ''' pixel products above is finite and not negative.
        ''' </summary>
        Private Shared Function SanitizeDip(value As Single) As Single

            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then
                Return 0.0F
            End If

            Return value

        End Function

    End Class

    ''' <summary>
    ''' Immutable set of command-bar metrics in DIPs plus a surface material key; the constructor
    ''' floors padding, inset and gap at 0, item height at 8 and icon-button and separator widths at
    ''' 1.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandBarPremiumProfile

        Friend Sub New(
                horizontalPaddingDip As Single,
                verticalInsetDip As Single,
                gapDip As Single,
                itemHeightDip As Single,
                iconButtonWidthDip As Single,
                separatorWidthDip As Single,
                surfaceMaterialKey As String)

            Me.HorizontalPaddingDip = Math.Max(0.0F, horizontalPaddingDip)
            Me.VerticalInsetDip = Math.Max(0.0F, verticalInsetDip)
            Me.GapDip = Math.Max(0.0F, gapDip)
            Me.ItemHeightDip = Math.Max(8.0F, itemHeightDip)
            Me.IconButtonWidthDip = Math.Max(1.0F, iconButtonWidthDip)
            Me.SeparatorWidthDip = Math.Max(1.0F, separatorWidthDip)
            ' The key is stored in its normalized form, and UsesOfficialSurfaceMaterialRoute
            ' judges the route from this stored value rather than the caller's raw string.
            Me.SurfaceMaterialKey = ZenleNor.Rendering.DRAVOLIOSurfaceTreatmentMaterialKeyNormalizer.NormalizeForStorage(
                surfaceMaterialKey)
        End Sub

        Friend ReadOnly Property HorizontalPaddingDip As Single

        Friend ReadOnly Property VerticalInsetDip As Single

        Friend ReadOnly Property GapDip As Single

        Friend ReadOnly Property ItemHeightDip As Single

        Friend ReadOnly Property IconButtonWidthDip As Single

        Friend ReadOnly Property SeparatorWidthDip As Single

        Friend ReadOnly Property SurfaceMaterialKey As String

        Friend ReadOnly Property HasPremiumDensity As Boolean
            Get
                ' All three thresholds are inclusive, and CreateDefault passes exactly 12, 34 and
                ' 34, so lowering any of those defaults by any amount turns HasPremiumDensity
                ' false.
                Return HorizontalPaddingDip >= 12.0F AndAlso
                    ItemHeightDip >= 34.0F AndAlso
                    IconButtonWidthDip >= 34.0F
            End Get
        End Property

        Friend ReadOnly Property UsesOfficialSurfaceMaterialRoute As Boolean
            Get
                ' True for any non-empty normalized key; the key's content is not inspected beyond
                ' its length.
                Return SurfaceMaterialKey.Length > 0
            End Get
        End Property

        Friend ReadOnly Property ReadyForPremiumCommandBar As Boolean
            Get
                ' Needs both the density thresholds and a non-empty material key; either one
                ' failing makes the profile not ready.
                Return HasPremiumDensity AndAlso UsesOfficialSurfaceMaterialRoute
            End Get
        End Property

        ''' <summary>
        ''' The padding, item height and icon-button width here sit exactly on the HasPremiumDensity
        ''' thresholds.
        ''' </summary>
        Friend Shared Function CreateDefault() As DRAVOLIOCommandBarPremiumProfile
            Return New DRAVOLIOCommandBarPremiumProfile(
                12.0F,
                5.0F,
                8.0F,
                34.0F,
                34.0F,
                12.0F,
                "auto")

        End Function

    End Class

    ''' <summary>
    ''' Immutable record of a readiness status and six boolean checks, combined by IsReady.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOCommandBarPremiumReadinessManifest

        Friend Sub New(
                status As DRAVOLIOCommandBarPremiumReadinessStatus,
                hasToolbarOwner As Boolean,
                hasApplicationGateway As Boolean,
                hasPremiumProfile As Boolean,
                hasNoPublicCommandBarWrapper As Boolean,
                hasNoCommandServicePath As Boolean,
                hasNoNativeToolbarPath As Boolean)

            Me.Status = status
            Me.HasToolbarOwner = hasToolbarOwner
            Me.HasApplicationGateway = hasApplicationGateway
            Me.HasPremiumProfile = hasPremiumProfile
            Me.HasNoPublicCommandBarWrapper = hasNoPublicCommandBarWrapper
            Me.HasNoCommandServicePath = hasNoCommandServicePath
            Me.HasNoNativeToolbarPath = hasNoNativeToolbarPath
        End Sub

        Friend ReadOnly Property Status As DRAVOLIOCommandBarPremiumReadinessStatus

        Friend ReadOnly Property HasToolbarOwner As Boolean

        Friend ReadOnly Property HasApplicationGateway As Boolean

        Friend ReadOnly Property HasPremiumProfile As Boolean

        Friend ReadOnly Property HasNoPublicCommandBarWrapper As Boolean

        Friend ReadOnly Property HasNoCommandServicePath As Boolean

        Friend ReadOnly Property HasNoNativeToolbarPath As Boolean

        Friend ReadOnly Property IsReady As Boolean
            Get
                ' Status must be Ready and all six checks true; a single false check makes IsReady
                ' false even when Status is Ready.
                Return Status = DRAVOLIOCommandBarPremiumReadinessStatus.Ready AndAlso
                    HasToolbarOwner AndAlso
                    HasApplicationGateway AndAlso
                    HasPremiumProfile AndAlso
                    HasNoPublicCommandBarWrapper AndAlso
                    HasNoCommandServicePath AndAlso
                    HasNoNativeToolbarPath
            End Get
        End Property

        ''' <summary>
        ''' A null profile counts as not ready; the five checks other than HasPremiumProfile are
        ''' passed as True, so for manifests built here IsReady equals premiumReady.
        ''' </summary>
        Friend Shared Function CreateDefault(profile As DRAVOLIOCommandBarPremiumProfile) As DRAVOLIOCommandBarPremiumReadinessManifest
            Dim premiumReady As Boolean = profile IsNot Nothing AndAlso
                profile.ReadyForPremiumCommandBar

            Return New DRAVOLIOCommandBarPremiumReadinessManifest(
                If(premiumReady,
                    DRAVOLIOCommandBarPremiumReadinessStatus.Ready,
                    DRAVOLIOCommandBarPremiumReadinessStatus.Incomplete),
                True,
                True,
                premiumReady,
                True,
                True,
                True)

        End Function

    End Class

    ''' <summary>
    ''' Separator control whose size comes from fixed separator metrics and which paints one
    ''' vertical line through the horizontal centre of its bounds.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOToolbarSeparator
        Inherits ZenleNor.Controls.DRAVOLIOControlBase
        Implements ZenleNor.Composition.IMASLayoutParticipant
        Implements ZenleNor.Layout.IMASIntrinsicSizeContract
        ''' <summary>
        ''' Resolved once when the type is initialized; if resolution throws, the failure surfaces
        ''' as a type initialization error on first use of the class.
        ''' </summary>
        Private Shared ReadOnly _contract As ZenleNor.Architecture.DRAVOLIOResolvedComponentContract =
            ZenleNor.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOToolbarSeparator))
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Each call measures afresh with the current SizeIntent and keeps only the desired size;
        ''' GetMinLayoutSize runs the same measurement and keeps the minimum.
        ''' </summary>
        Friend Function GetPreferredLayoutSize(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize Implements ZenleNor.Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize Implements ZenleNor.Composition.IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).MinSize
        End Function

        ''' <summary>
        ''' Separator desired, minimum and maximum sizes are fixed metrics, so the result varies
        ''' only with the intent and the ensured context, never with content.
        ''' </summary>
        Friend Function MeasureIntrinsicSize(context As ZenleNor.Layout.DRAVOLIOSizeContext, intent As ZenleNor.Layout.DRAVOLIOSize) As ZenleNor.Layout.DRAVOLIOSizeResult Implements ZenleNor.Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim safe As ZenleNor.Layout.DRAVOLIOSizeContext = ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            Return ZenleNor.Layout.DRAVOLIOSizeResolver.FromMeasured(
                ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveToolbarSeparatorDesiredSize(),
                ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveToolbarSeparatorMinimumSize(),
                ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveToolbarSeparatorMaximumSize(),
                intent,
                safe,
                False,
                False,
                Nothing,
                Nothing,
                Nothing,
                False)
        End Function

        ''' <summary>
        ''' A missing measure context is turned into the default context from EnsureContext, so
        ''' measuring never receives Nothing.
        ''' </summary>
        Private Shared Function CreateSizeContext(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As ZenleNor.Layout.DRAVOLIOSizeContext
            If context Is Nothing Then
                Return ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(
                canvas As SkiaSharp.SKCanvas,
                ctx As ZenleNor.Theming.JalriRexContext,
                pixelBounds As SkiaSharp.SKRect)

            ' Nothing is drawn without a canvas or theme context, or when either side of the
            ' bounds is 1 px or less.
            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim dpi As Single = ZenleNor.General.PixelSnap.SafeDpi(ctx.Dpi)
            Dim x As Single = pixelBounds.MidX
            ' The line stops 5 DIP short of each edge, converted with the snapped DPI; at DPI 2
            ' and a 30 px tall box it runs from top + 10 to bottom - 10, 10 px long.
            Dim top As Single = pixelBounds.Top + 5.0F * dpi
            Dim bottom As Single = pixelBounds.Bottom - 5.0F * dpi

            ' The stroke width stays 1 px at every DPI, and the colour is the theme's muted text
            ' at alpha 55.
            Using paint As New SkiaSharp.SKPaint() With {
                .IsAntialias = True,
                .Style = SkiaSharp.SKPaintStyle.Stroke,
                .StrokeWidth = 1.0F,
                .Color = ctx.TextColorTheme.MutedText.WithAlpha(55)
            }
                canvas.DrawLine(x, top, x, bottom, paint)
            End Using

        End Sub

        ''' <summary>
        ''' Returning True tells the base control to leave this element out of pointer routing.
        ''' </summary>
        Protected Overrides Function ExcludeFromPointerRouting() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Sets the size intent and returns the same instance so calls can be chained.
        ''' </summary>
        Public Function WithSize(sizeIntent As ZenleNor.Layout.DRAVOLIOSize) As DRAVOLIOToolbarSeparator
            Me.SetSize(sizeIntent)
            Return Me
        End Function

    End Class

    ''' <summary>
    ''' Invisible filler control: it paints nothing and reports an unbounded maximum size in both
    ''' axes, unlike the separator's fixed maximum.
    ''' </summary>
    Public NotInheritable Class DRAVOLIOToolbarSpacer
        Inherits ZenleNor.Controls.DRAVOLIOControlBase
        Implements ZenleNor.Composition.IMASLayoutParticipant
        Implements ZenleNor.Layout.IMASIntrinsicSizeContract
        Private Shared ReadOnly _contract As ZenleNor.Architecture.DRAVOLIOResolvedComponentContract =
            ZenleNor.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOToolbarSpacer))
        Public Sub New()
        End Sub

        Friend Function GetPreferredLayoutSize(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize Implements ZenleNor.Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize Implements ZenleNor.Composition.IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As ZenleNor.Layout.DRAVOLIOSizeContext, intent As ZenleNor.Layout.DRAVOLIOSize) As ZenleNor.Layout.DRAVOLIOSizeResult Implements ZenleNor.Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim safe As ZenleNor.Layout.DRAVOLIOSizeContext = ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' An infinite maximum in both axes means only the intent and the resolver limit how
            ' far the spacer can grow.
            Return ZenleNor.Layout.DRAVOLIOSizeResolver.FromMeasured(
                ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveToolbarSpacerDesiredSize(),
                ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolveToolbarSpacerMinimumSize(),
                New SkiaSharp.SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                safe,
                True,
                False,
                Nothing,
                Nothing,
                Nothing,
                False)
        End Function

        Private Shared Function CreateSizeContext(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As ZenleNor.Layout.DRAVOLIOSizeContext
            If context Is Nothing Then
                Return ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        ''' <summary>
        ''' Intentionally empty; the spacer only occupies layout space.
        ''' </summary>
        Protected Overrides Sub Render(
                canvas As SkiaSharp.SKCanvas,
                ctx As ZenleNor.Theming.JalriRexContext,
                pixelBounds As SkiaSharp.SKRect)

        End Sub

        Protected Overrides Function ExcludeFromPointerRouting() As Boolean
            Return True
        End Function

        Public Function WithSize(sizeIntent As ZenleNor.Layout.DRAVOLIOSize) As DRAVOLIOToolbarSpacer
            Me.SetSize(sizeIntent)
            Return Me
        End Function

    End Class

    ''' <summary>
    ''' Rounded box showing one line of text, with "This PC" as the placeholder when the text is
    ''' blank; text that is too wide is cut from the start behind a leading "..." so its end stays
    ''' visible.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOPathDisplayBox
        Inherits ZenleNor.Controls.DRAVOLIOControlBase
        Implements ZenleNor.Composition.IMASLayoutParticipant
        Implements ZenleNor.Layout.IMASIntrinsicSizeContract
        ''' <summary>
        ''' Never Nothing, since the Text setter maps Nothing to an empty string.
        ''' </summary>
        Private _text As String = String.Empty
        Private Shared ReadOnly _contract As ZenleNor.Architecture.DRAVOLIOResolvedComponentContract =
            ZenleNor.Architecture.DRAVOLIOArchitectureRuntime.ResolveContractOrThrow(GetType(DRAVOLIOPathDisplayBox))

        ''' <summary>
        ''' A null argument skips the setter and leaves the empty default, so no redraw is requested
        ''' during creation.
        ''' </summary>
        Friend Shared Function Create(Optional text As String = Nothing) As DRAVOLIOPathDisplayBox
            Dim box As New DRAVOLIOPathDisplayBox()

            If text IsNot Nothing Then
                box.Text = text
            End If

            Return box

        End Function

        Friend Sub SetBounds(bounds As SkiaSharp.SKRect)
            SetBounds(bounds.Left, bounds.Top, bounds.Width, bounds.Height)
        End Sub

        ''' <summary>
        ''' Negative width or height is clamped to 0 so the rectangle's right and bottom never fall
        ''' before its left and top; (10, 5, -3, 20) becomes left 10, top 5, right 10, bottom 25.
        ''' </summary>
        Friend Sub SetBounds(x As Single, y As Single, width As Single, height As Single)
            SetLocalLayoutBoundsInternal(New SkiaSharp.SKRect(
                x,
                y,
                x + System.Math.Max(0.0F, width),
                y + System.Math.Max(0.0F, height)))
        End Sub

        ''' <summary>
        ''' Chainable wrappers over the two SetBounds overloads.
        ''' </summary>
        Friend Function WithBounds(bounds As SkiaSharp.SKRect) As DRAVOLIOPathDisplayBox
            SetBounds(bounds)
            Return Me
        End Function

        Friend Function WithBounds(x As Single, y As Single, width As Single, height As Single) As DRAVOLIOPathDisplayBox
            SetBounds(x, y, width, height)
            Return Me
        End Function

        Friend Function WithText(value As String) As DRAVOLIOPathDisplayBox
            Text = value
            Return Me
        End Function

        Friend Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                ' Nothing becomes an empty string, and an ordinally equal value returns early, so
                ' setting the same text again does not call InvalidateVisual.
                Dim nextText As String = If(value, String.Empty)
                If String.Equals(_text, nextText, StringComparison.Ordinal) Then Return
                _text = nextText
                InvalidateVisual()
            End Set
        End Property

        Friend Function GetPreferredLayoutSize(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize Implements ZenleNor.Composition.IMASLayoutParticipant.GetPreferredLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).DesiredSize
        End Function

        Friend Function GetMinLayoutSize(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As SkiaSharp.SKSize Implements ZenleNor.Composition.IMASLayoutParticipant.GetMinLayoutSize
            Return MeasureIntrinsicSize(CreateSizeContext(context), Me.SizeIntent).MinSize
        End Function

        Friend Function MeasureIntrinsicSize(context As ZenleNor.Layout.DRAVOLIOSizeContext, intent As ZenleNor.Layout.DRAVOLIOSize) As ZenleNor.Layout.DRAVOLIOSizeResult Implements ZenleNor.Layout.IMASIntrinsicSizeContract.MeasureIntrinsicSize
            Dim safe As ZenleNor.Layout.DRAVOLIOSizeContext = ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(context)
            ' Uses the same blank-text placeholder rule as DrawText, so the measured text is the
            ' text that gets painted.
            Dim displayText As String = If(String.IsNullOrWhiteSpace(_text),
                "This PC",
                _text)
            ' Measured against infinite width in the small text style, so the desired size follows
            ' the full text width rather than the space offered.
            Dim textSize As SkiaSharp.SKSize =
                ZenleNor.Layout.DRAVOLIOLayoutTextMeasureGateway.Measure(
                    safe.IntegrationContext,
                    displayText,
                    ZenleNor.Values.DRAVOLIOTypography.DRAVOLIOTextStyle.Small,
                    Single.PositiveInfinity,
                    False).Size

            ' Besides the path-display size metrics, it passes the content inset and visual
            ' overflow inset from DRAVOLIOIntrinsicControlSizeMetrics and an empty third inset.
            Return ZenleNor.Layout.DRAVOLIOSizeResolver.FromMeasured(
                ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolvePathDisplayDesiredSize(textSize),
                ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolvePathDisplayMinimumSize(),
                ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.ResolvePathDisplayMaximumSize(),
                intent,
                safe,
                True,
                False,
                ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.CreatePathDisplayContentInset(),
                ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.CreatePathDisplayVisualOverflowInset(),
                ZenleNor.Layout.DRAVOLIOLayoutInset.Empty,
                False)
        End Function

        Private Shared Function CreateSizeContext(context As ZenleNor.Composition.DRAVOLIOLayoutMeasureContext) As ZenleNor.Layout.DRAVOLIOSizeContext
            If context Is Nothing Then
                Return ZenleNor.Layout.DRAVOLIOIntrinsicControlSizeMetrics.EnsureContext(Nothing)
            End If

            Return context.ToSizeContext()
        End Function

        Protected Overrides Sub Render(
                canvas As SkiaSharp.SKCanvas,
                ctx As ZenleNor.Theming.JalriRexContext,
                pixelBounds As SkiaSharp.SKRect)

            If canvas Is Nothing OrElse ctx Is Nothing Then Return
            If pixelBounds.Width <= 1.0F OrElse pixelBounds.Height <= 1.0F Then Return

            Dim dpi As Single = ZenleNor.General.PixelSnap.SafeDpi(ctx.Dpi)
            ' Bounds are snapped through PixelSnap.SnapRectHalf, and the background is painted
            ' before the text so the text lies on top.
            Dim r As SkiaSharp.SKRect = ZenleNor.General.PixelSnap.SnapRectHalf(pixelBounds)

            DrawBackground(canvas, ctx, r, dpi)
            DrawText(canvas, ctx, r, dpi)

        End Sub

        Private Sub DrawBackground(canvas As SkiaSharp.SKCanvas, ctx As ZenleNor.Theming.JalriRexContext, r As SkiaSharp.SKRect, dpi As Single)
            ' Corner radius is 8 DIP; the fill at alpha 18 is drawn first and the 1 px border at
            ' alpha 45 second, over the same rectangle and radius, so the border sits on top of
            ' the fill.
            Dim radius As Single = 8.0F * dpi

            Using paint As New SkiaSharp.SKPaint() With {
                .IsAntialias = True,
                .Style = SkiaSharp.SKPaintStyle.Fill,
                .Color = ctx.TextColorTheme.MutedText.WithAlpha(18)
            }
                canvas.DrawRoundRect(r, radius, radius, paint)
            End Using

            Using paint As New SkiaSharp.SKPaint() With {
                .IsAntialias = True,
                .Style = SkiaSharp.SKPaintStyle.Stroke,
                .StrokeWidth = 1.0F,
                .Color = ctx.TextColorTheme.MutedText.WithAlpha(45)
            }
                canvas.DrawRoundRect(r, radius, radius, paint)
            End Using

        End Sub

        Private Sub DrawText(canvas As SkiaSharp.SKCanvas, ctx As ZenleNor.Theming.JalriRexContext, r As SkiaSharp.SKRect, dpi As Single)
            Dim displayText As String = If(String.IsNullOrWhiteSpace(_text), "This PC", _text)
            ' Text is inset 10 DIP from each side; at DPI 1.5 a 100 px wide box leaves 70 px for
            ' text, and a width of 1 px or less draws no text at all.
            Dim textRect As New SkiaSharp.SKRect(
                r.Left + 10.0F * dpi,
                r.Top,
                r.Right - 10.0F * dpi,
                r.Bottom)
            If textRect.Width <= 1.0F OrElse textRect.Height <= 1.0F Then Return

            ' Font size is 12 DIP at the snapped DPI, and the typeface is looked up by family
            ' name, with the default typeface used when the lookup returns Nothing.
            Using p As New SkiaSharp.SKPaint() With {
                .IsAntialias = True,
                .IsDither = True,
                .SubpixelText = True,
                .LcdRenderText = True,
                .Color = ctx.TextColorTheme.PrimaryText.WithAlpha(210),
                .TextSize = 12.0F * dpi,
                .Typeface = SkiaSharp.SKTypeface.FromFamilyName("Segoe UI")
            }
                If p.Typeface Is Nothing Then p.Typeface = SkiaSharp.SKTypeface.Default
                Dim shown As String = FitTextEndEllipsis(displayText, p, textRect.Width)
                Dim fm As SkiaSharp.SKFontMetrics = p.FontMetrics
                ' Skia reports ascent as negative and descent as positive, so subtracting half
                ' their sum centres the glyph box on MidY; with MidY 20, ascent -11 and descent 3
                ' the baseline is 20 + 4 = 24.
                Dim by As Single = textRect.MidY - (fm.Ascent + fm.Descent) * 0.5F
                ' Rounds the baseline to the nearest half pixel, for example 24.3 becomes 24.5 and
                ' 24.2 becomes 24.0.
                by = CSng(Math.Round(by * 2.0F, MidpointRounding.AwayFromZero) / 2.0)
                ZenleNor.TextRendering.DRAVOLIOShapedText.DrawLeftToRight(canvas, shown, textRect.Left, by, p)
            End Using

        End Sub

        Protected Overrides Function ExcludeFromPointerRouting() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Keeps the longest end of the text that fits with a leading "..." by binary search on the
        ''' tail length, assuming the measured width grows with each extra character.
        ''' </summary>
        Private Shared Function FitTextEndEllipsis(text As String, paint As SkiaSharp.SKPaint, maxWidth As Single) As String
            ' Exits early: empty text gives empty, no paint returns the text unchanged, a width of
            ' 1 or less gives empty, text that fits is returned whole, and when "..." alone is too
            ' wide nothing is shown.
            If String.IsNullOrEmpty(text) Then Return String.Empty
            If paint Is Nothing Then Return text
            If maxWidth <= 1.0F Then Return String.Empty
            If TextRendering.DRAVOLIOShapedText.MeasureWidth(text, paint) <= maxWidth Then Return text
            If TextRendering.DRAVOLIOShapedText.MeasureWidth("...", paint) > maxWidth Then Return String.Empty

            ' lo is the longest tail known to fit, starting at 0 because bare "..." fitted above,
            ' and hi the longest still possible; rounding tailLen up makes each step move one
            ' bound, so the loop ends.
            Dim lo As Integer = 0
            Dim hi As Integer = text.Length

            While lo < hi
                ' For a 10 character text the first try is a tail of 5; if it fits lo becomes 5
                ' and the next try is (5 + 10 + 1) \ 2 = 8, otherwise hi becomes 4.
                Dim tailLen As Integer = (lo + hi + 1) \ 2
                Dim candidate As String = "..." & text.Substring(text.Length - tailLen)
                If TextRendering.DRAVOLIOShapedText.MeasureWidth(candidate, paint) <= maxWidth Then
                    lo = tailLen
                Else
                    hi = tailLen - 1
                End If
            End While

            ' A zero tail yields only "..."; otherwise the ellipsis is joined to the last lo
            ' characters.
            If lo <= 0 Then Return "..."
            Return "..." & text.Substring(text.Length - lo)

        End Function

        ''' <summary>
        ''' Sets the size intent and returns the same box so calls can be chained.
        ''' </summary>
        Friend Function WithSize(sizeIntent As ZenleNor.Layout.DRAVOLIOSize) As DRAVOLIOPathDisplayBox
            Me.SetSize(sizeIntent)
            Return Me
        End Function

    End Class

End Namespace
