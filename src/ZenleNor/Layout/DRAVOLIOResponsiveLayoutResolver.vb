' Turns a window or container size into a responsive layout profile with a mode, three clamped
' scales and two pressure values. FromTheme builds an integration context and calls
' FromIntegration, which converts sanitized pixel bounds to DIP by dividing by the normalized DPI
' scale. FromLogicalSize goes the other way, building origin-based pixel bounds from a DIP size.
' Both feed FromResolved, which picks one mode with ResolveMode and passes it to all three scale
' resolvers. No state is kept between calls.
Imports SkiaSharp
Imports ZenleNor.Theming

Namespace ZenleNor.Layout
''' <summary>
''' Provides the internal responsive layout resolver that turns current window and container pressure into typed layout contracts.
''' </summary>
Friend NotInheritable Class DRAVOLIOResponsiveLayoutResolver
    ''' <summary>
    ''' Bounds used by ClampScale for every chrome, gap and content scale; MinimumScale is also the
    ''' Collapsed gap factor.
    ''' </summary>
    Private Const MinimumScale As Single = 0.64F
    Private Const MaximumScale As Single = 1.32F

    ''' <summary>
    ''' All members are Shared, so the private constructor leaves nothing to instantiate.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Creates a responsive profile from the active DRAVOLIO theme context and physical bounds.
    ''' </summary>
    Friend Shared Function FromTheme(
        themeContext As JalriRexContext,
        pixelBounds As SKRect,
        sizeIntent As DRAVOLIOSize,
        Optional thresholds As DRAVOLIOResponsiveLayoutThresholds = Nothing) As DRAVOLIOResponsiveLayoutProfile
        ' The context is built with no text measurer.
        Return FromIntegration(DRAVOLIOSizeLayoutIntegrationGateway.FromTheme(themeContext, textMeasurer:=Nothing), pixelBounds, sizeIntent, thresholds)
    End Function

    ''' <summary>
    ''' Creates a responsive profile from the integration context and physical bounds.
    ''' </summary>
    Friend Shared Function FromIntegration(
        integrationContext As DRAVOLIOSizeLayoutIntegrationContext,
        pixelBounds As SKRect,
        sizeIntent As DRAVOLIOSize,
        Optional thresholds As DRAVOLIOResponsiveLayoutThresholds = Nothing) As DRAVOLIOResponsiveLayoutProfile
        ' A Nothing context is replaced by Empty so the property reads below have an object to
        ' read from.
        Dim normalizedContext = If(integrationContext, DRAVOLIOSizeLayoutIntegrationContext.Empty)
        Dim scale = DRAVOLIOLayoutDpiResolver.NormalizeScale(normalizedContext.DpiScale, normalizedContext.ThemeContext)
        Dim normalizedBounds = SanitizeRect(pixelBounds)
        ' For example, 1920x1080 pixel bounds with a normalized scale of 1.5 give a 1280x720 DIP
        ' size; empty or invalid bounds give 0x0, which later resolves to Collapsed.
        Dim logicalSize = PixelBoundsToDipSize(normalizedBounds, scale)
        Return FromResolved(normalizedContext, normalizedBounds, logicalSize, sizeIntent, thresholds)
    End Function

    ''' <summary>
    ''' Creates a responsive profile from an already logical DIP content size.
    ''' </summary>
    Friend Shared Function FromLogicalSize(
        integrationContext As DRAVOLIOSizeLayoutIntegrationContext,
        availableSizeDip As SKSize,
        sizeIntent As DRAVOLIOSize,
        Optional thresholds As DRAVOLIOResponsiveLayoutThresholds = Nothing) As DRAVOLIOResponsiveLayoutProfile
        Dim normalizedContext = If(integrationContext, DRAVOLIOSizeLayoutIntegrationContext.Empty)
        Dim scale = DRAVOLIOLayoutDpiResolver.NormalizeScale(normalizedContext.DpiScale, normalizedContext.ThemeContext)
        Dim normalizedSize = SanitizeSize(availableSizeDip)
        ' Synthetic bounds start at the origin, so 800x600 DIP at scale 1.25 becomes (0, 0, 1000,
        ' 750).
        Dim pixelBounds = New SKRect(0F, 0F, normalizedSize.Width * scale, normalizedSize.Height * scale)
        Return FromResolved(normalizedContext, pixelBounds, normalizedSize, sizeIntent, thresholds)
    End Function

    ''' <summary>
    ''' Bands are tested from narrowest to widest, so each check assumes the earlier ones passed.
    ''' Either dimension falling short demotes the mode, so the tighter dimension decides. A size
    ''' reaches a mode only if it meets that mode's width and height thresholds, otherwise it gets
    ''' the mode one step lower.
    ''' </summary>
    Friend Shared Function ResolveMode(
        availableSizeDip As SKSize,
        Optional thresholds As DRAVOLIOResponsiveLayoutThresholds = Nothing) As DRAVOLIOResponsiveLayoutMode
        Dim normalizedThresholds = DRAVOLIOResponsiveLayoutThresholds.Normalize(thresholds)
        Dim normalizedSize = SanitizeSize(availableSizeDip)
        Dim width = normalizedSize.Width
        Dim height = normalizedSize.Height
        ' NaN, infinite and negative lengths were already turned into 0, so they always land here
        ' as Collapsed.
        If width <= 0F OrElse height <= 0F Then
            Return DRAVOLIOResponsiveLayoutMode.Collapsed
        End If

        If width < normalizedThresholds.MinimalWidthDip OrElse height < normalizedThresholds.MinimalHeightDip Then
            Return DRAVOLIOResponsiveLayoutMode.Collapsed
        End If

        If width < normalizedThresholds.CompactWidthDip OrElse height < normalizedThresholds.CompactHeightDip Then
            Return DRAVOLIOResponsiveLayoutMode.Minimal
        End If

        If width < normalizedThresholds.DenseWidthDip OrElse height < normalizedThresholds.DenseHeightDip Then
            Return DRAVOLIOResponsiveLayoutMode.Compact
        End If

        If width < normalizedThresholds.FullWidthDip OrElse height < normalizedThresholds.FullHeightDip Then
            Return DRAVOLIOResponsiveLayoutMode.Dense
        End If

        Return DRAVOLIOResponsiveLayoutMode.Full
    End Function

    ''' <summary>
    ''' Takes the smaller of the height and gap profile factors. For example, HeightScale 1.1,
    ''' GapScale 1.0, a Compact intent (0.9) and Compact mode (0.88) give 1.0 × 0.9 × 0.88 = 0.792.
    ''' </summary>
    Friend Shared Function ResolveChromeScale(
        profile As DRAVOLIOSizeProfile,
        intent As DRAVOLIOSize,
        mode As DRAVOLIOResponsiveLayoutMode) As Single
        Dim normalizedProfile = DRAVOLIOSizeProfile.Normalize(profile)
        Return ClampScale(
            Math.Min(normalizedProfile.HeightScale, normalizedProfile.GapScale) *
            ResolveIntentScale(intent) *
            ResolveChromeModeScale(mode))
    End Function

    ''' <summary>
    ''' For example, GapScale 1.0 with a Large intent (1.16) in Collapsed mode (0.64) gives 0.7424,
    ''' which is inside the clamp range.
    ''' </summary>
    Friend Shared Function ResolveGapScale(
        profile As DRAVOLIOSizeProfile,
        intent As DRAVOLIOSize,
        mode As DRAVOLIOResponsiveLayoutMode) As Single
        Return ClampScale(
            DRAVOLIOSizeProfile.Normalize(profile).GapScale *
            ResolveIntentScale(intent) *
            ResolveGapModeScale(mode))
    End Function

    ''' <summary>
    ''' Averages the width and height factors. WidthScale 1.3 and HeightScale 1.3 with a Large
    ''' intent in Full mode give 1.508, which is clamped to 1.32.
    ''' </summary>
    Friend Shared Function ResolveContentScale(
        profile As DRAVOLIOSizeProfile,
        intent As DRAVOLIOSize,
        mode As DRAVOLIOResponsiveLayoutMode) As Single
        Dim normalizedProfile = DRAVOLIOSizeProfile.Normalize(profile)
        Return ClampScale(
            ((normalizedProfile.WidthScale + normalizedProfile.HeightScale) * 0.5F) *
            ResolveIntentScale(intent) *
            ResolveContentModeScale(mode))
    End Function

    ''' <summary>
    ''' Every input is normalized again here, so both entry paths may pass raw values. The mode is
    ''' computed once so that the three scales always agree on it.
    ''' </summary>
    Private Shared Function FromResolved(
        integrationContext As DRAVOLIOSizeLayoutIntegrationContext,
        pixelBounds As SKRect,
        availableSizeDip As SKSize,
        sizeIntent As DRAVOLIOSize,
        thresholds As DRAVOLIOResponsiveLayoutThresholds) As DRAVOLIOResponsiveLayoutProfile
        Dim normalizedContext = If(integrationContext, DRAVOLIOSizeLayoutIntegrationContext.Empty)
        Dim normalizedIntent = DRAVOLIOSize.Normalize(sizeIntent)
        Dim normalizedThresholds = DRAVOLIOResponsiveLayoutThresholds.Normalize(thresholds)
        Dim profile = DRAVOLIOSizeProfile.Normalize(normalizedContext.SizeProfile)
        ' The scale stored in the profile comes from the context, not from the pixel bounds.
        Dim scale = DRAVOLIOLayoutDpiResolver.NormalizeScale(normalizedContext.DpiScale, normalizedContext.ThemeContext)
        Dim normalizedSize = SanitizeSize(availableSizeDip)
        Dim mode = ResolveMode(normalizedSize, normalizedThresholds)
        Dim chromeScale = ResolveChromeScale(profile, normalizedIntent, mode)
        Dim gapScale = ResolveGapScale(profile, normalizedIntent, mode)
        Dim contentScale = ResolveContentScale(profile, normalizedIntent, mode)
        Return New DRAVOLIOResponsiveLayoutProfile(
            normalizedContext,
            normalizedIntent,
            mode,
            scale,
            normalizedSize,
            pixelBounds,
            chromeScale,
            gapScale,
            contentScale,
            ResolvePressure(normalizedSize.Width, normalizedThresholds.MinimalWidthDip, normalizedThresholds.FullWidthDip),
            ResolvePressure(normalizedSize.Height, normalizedThresholds.MinimalHeightDip, normalizedThresholds.FullHeightDip))
    End Function

    ''' <summary>
    ''' Compact intent shrinks by 10% and Large grows by 16%; every other kind is neutral.
    ''' </summary>
    Private Shared Function ResolveIntentScale(intent As DRAVOLIOSize) As Single
        Select Case DRAVOLIOSize.Normalize(intent).Kind
            Case DRAVOLIOSizeIntentKind.Compact
                Return 0.9F
            Case DRAVOLIOSizeIntentKind.Large
                Return 1.16F
            Case Else
                Return 1.0F
        End Select
    End Function

    ''' <summary>
    ''' Chrome shrinks steadily from 1.0 in Full to 0.68 in Collapsed; Full and any unlisted mode
    ''' fall to the Else branch.
    ''' </summary>
    Private Shared Function ResolveChromeModeScale(mode As DRAVOLIOResponsiveLayoutMode) As Single
        Select Case mode
            Case DRAVOLIOResponsiveLayoutMode.Dense
                Return 0.96F
            Case DRAVOLIOResponsiveLayoutMode.Compact
                Return 0.88F
            Case DRAVOLIOResponsiveLayoutMode.Minimal
                Return 0.78F
            Case DRAVOLIOResponsiveLayoutMode.Collapsed
                Return 0.68F
            Case Else
                Return 1.0F
        End Select
    End Function

    ''' <summary>
    ''' Gaps shrink the most of the three scales. The Collapsed factor sits at the clamp floor, so a
    ''' Compact intent is clamped back up to 0.64.
    ''' </summary>
    Private Shared Function ResolveGapModeScale(mode As DRAVOLIOResponsiveLayoutMode) As Single
        Select Case mode
            Case DRAVOLIOResponsiveLayoutMode.Dense
                Return 0.94F
            Case DRAVOLIOResponsiveLayoutMode.Compact
                Return 0.84F
            Case DRAVOLIOResponsiveLayoutMode.Minimal
                Return 0.72F
            Case DRAVOLIOResponsiveLayoutMode.Collapsed
                Return MinimumScale
            Case Else
                Return 1.0F
        End Select
    End Function

    ''' <summary>
    ''' Content shrinks the least, bottoming out at 0.8.
    ''' </summary>
    Private Shared Function ResolveContentModeScale(mode As DRAVOLIOResponsiveLayoutMode) As Single
        Select Case mode
            Case DRAVOLIOResponsiveLayoutMode.Dense
                Return 0.98F
            Case DRAVOLIOResponsiveLayoutMode.Compact
                Return 0.94F
            Case DRAVOLIOResponsiveLayoutMode.Minimal
                Return 0.88F
            Case DRAVOLIOResponsiveLayoutMode.Collapsed
                Return 0.8F
            Case Else
                Return 1.0F
        End Select
    End Function

    ''' <summary>
    ''' The scale is normalized again with no theme context before it is used as a divisor.
    ''' </summary>
    Private Shared Function PixelBoundsToDipSize(bounds As SKRect, dpi As Single) As SKSize
        Dim normalizedDpi = DRAVOLIOLayoutDpiResolver.NormalizeScale(dpi, Nothing)
        If bounds.IsEmpty OrElse bounds.Width <= 0F OrElse bounds.Height <= 0F Then
            Return SKSize.Empty
        End If

        Return New SKSize(bounds.Width / normalizedDpi, bounds.Height / normalizedDpi)
    End Function

    ''' <summary>
    ''' Linear interpolation clamped to 0..1, for example a width of 900 with a minimum of 400 and a
    ''' full value of 1400 gives 0.5. The full value is forced to at least minimum + 1, so the
    ''' divisor is never below 1.
    ''' </summary>
    Private Shared Function ResolvePressure(value As Single, minimum As Single, full As Single) As Single
        Dim normalizedValue = SanitizeLength(value)
        Dim normalizedMinimum = Math.Max(0F, SanitizeLength(minimum))
        Dim normalizedFull = Math.Max(normalizedMinimum + 1F, SanitizeLength(full))
        If normalizedValue <= normalizedMinimum Then
            Return 0F
        End If
        If normalizedValue >= normalizedFull Then
            Return 1.0F
        End If

        Return (normalizedValue - normalizedMinimum) / (normalizedFull - normalizedMinimum)
    End Function

    Private Shared Function ClampScale(value As Single) As Single
        ' Invalid or non-positive products fall back to the neutral 1.0, not to MinimumScale.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0F Then
            Return 1.0F
        End If

        Return Math.Min(MaximumScale, Math.Max(MinimumScale, value))
    End Function

    Private Shared Function SanitizeSize(size As SKSize) As SKSize
        Return New SKSize(
            SanitizeLength(size.Width),
            SanitizeLength(size.Height))
    End Function

    Private Shared Function SanitizeLength(value As Single) As Single
        ' Lengths that are NaN, infinite or negative become 0.
        If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0F Then
            Return 0F
        End If

        Return value
    End Function

    ''' <summary>
    ''' Rectangles that are empty, have any NaN edge, or are inverted with negative width or height
    ''' become Empty. All others are returned unchanged, with their origin kept.
    ''' </summary>
    Private Shared Function SanitizeRect(rect As SKRect) As SKRect
        If rect.IsEmpty Then
            Return SKRect.Empty
        End If

        If Single.IsNaN(rect.Left) OrElse
           Single.IsNaN(rect.Top) OrElse
           Single.IsNaN(rect.Right) OrElse
           Single.IsNaN(rect.Bottom) OrElse
           rect.Width < 0F OrElse
           rect.Height < 0F Then
            Return SKRect.Empty
        End If

        Return rect
    End Function
End Class
End Namespace
