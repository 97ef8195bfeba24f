' Holds one immutable snapshot of the inputs that responsive layout reads: integration context,
' normalized size profile and intent, mode, DPI scale, available space, three component scales and
' two pressures. The constructor sanitizes every input once, so readers can multiply without
' checking again: a null context becomes Empty, bad lengths become 0, bad scales become 1, and
' pressures are clamped to 0..1. The DipToPx family turns a sanitized DIP length into pixels using
' DpiScale and, for chrome, gap and content, that component's scale. The Scale*Dip family applies
' only the component scale and stays in DIP. The flags for collapsed, minimal and compact layouts
' are read from Mode.
Imports SkiaSharp

Namespace ZenleNor.Layout
    ''' <summary>Renderer-owned responsive policy snapshot derived from the host SizeProfile.</summary>
    Friend NotInheritable Class DRAVOLIOResponsiveLayoutProfile
        Friend Sub New(integrationContext As DRAVOLIOSizeLayoutIntegrationContext,
                       sizeIntent As DRAVOLIOSize,
                       mode As DRAVOLIOResponsiveLayoutMode,
                       dpiScale As Single,
                       availableSizeDip As SKSize,
                       availableBoundsPx As SKRect,
                       chromeScale As Single,
                       gapScale As Single,
                       contentScale As Single,
                       widthPressure As Single,
                       heightPressure As Single)
            ' A null context is replaced by Empty, so SizeProfile and ThemeContext can be read
            ' below without null checks.
            Dim resolvedIntegrationContext As DRAVOLIOSizeLayoutIntegrationContext = If(integrationContext, DRAVOLIOSizeLayoutIntegrationContext.Empty)
            Me._IntegrationContext = resolvedIntegrationContext
            Me._SizeProfile = DRAVOLIOSizeProfile.Normalize(resolvedIntegrationContext.SizeProfile)
            Me._SizeIntent = DRAVOLIOSize.Normalize(sizeIntent)
            Me._Mode = mode
            ' The theme context is passed along with the raw scale; how an unusable scale is
            ' replaced is decided by DRAVOLIOLayoutDpiResolver.NormalizeScale.
            Me._DpiScale = DRAVOLIOLayoutDpiResolver.NormalizeScale(dpiScale, resolvedIntegrationContext.ThemeContext)
            ' Unlike DRAVOLIOSizeContext, an infinite available length becomes 0 here, as do NaN and
            ' negative lengths.
            Me._AvailableSizeDip = New SKSize(SanitizeLength(availableSizeDip.Width), SanitizeLength(availableSizeDip.Height))
            ' Becomes SKRect.Empty when already empty, when any edge is NaN, or when Right is left
            ' of Left or Bottom is above Top.
            Me._AvailableBoundsPx = SanitizeRect(availableBoundsPx)
            ' Zero, negative, NaN and infinite scales fall back to 1, so chromeScale -0.5 leaves
            ' chrome at its unscaled size instead of flipping its sign.
            Me._ChromeScale = SanitizeScale(chromeScale, 1.0F)
            Me._GapScale = SanitizeScale(gapScale, 1.0F)
            Me._ContentScale = SanitizeScale(contentScale, 1.0F)
            ' For example 1.7 becomes 1 and -0.2 becomes 0, while NaN and infinity both become 0.
            Me._WidthPressure = Clamp01(widthPressure)
            Me._HeightPressure = Clamp01(heightPressure)
        End Sub

        Friend ReadOnly Property IntegrationContext As DRAVOLIOSizeLayoutIntegrationContext
        Friend ReadOnly Property SizeProfile As DRAVOLIOSizeProfile
        Friend ReadOnly Property SizeIntent As DRAVOLIOSize
        Friend ReadOnly Property Mode As DRAVOLIOResponsiveLayoutMode
        Friend ReadOnly Property DpiScale As Single
        Friend ReadOnly Property AvailableSizeDip As SKSize
        Friend ReadOnly Property AvailableBoundsPx As SKRect
        Friend ReadOnly Property ChromeScale As Single
        Friend ReadOnly Property GapScale As Single
        Friend ReadOnly Property ContentScale As Single
        Friend ReadOnly Property WidthPressure As Single
        Friend ReadOnly Property HeightPressure As Single

        Friend ReadOnly Property IsCollapsed As Boolean
            Get
                Return Me.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
            End Get
        End Property

        ''' <summary>
        ''' These checks rely on DRAVOLIOResponsiveLayoutMode values rising as the layout shrinks;
        ''' reordering the enum changes every "or smaller" test.
        ''' </summary>
        Friend ReadOnly Property IsMinimalOrSmaller As Boolean
            Get
                Return Me.Mode >= DRAVOLIOResponsiveLayoutMode.Minimal
            End Get
        End Property

        Friend ReadOnly Property IsCompactOrSmaller As Boolean
            Get
                Return Me.Mode >= DRAVOLIOResponsiveLayoutMode.Compact
            End Get
        End Property

        ''' <summary>
        ''' Example: 12 DIP at DpiScale 1.5 gives 18 px, and a negative or NaN input gives 0 px.
        ''' </summary>
        Friend Function DipToPx(value As Single) As Single
            Return SanitizeLength(value) * Me.DpiScale
        End Function

        ''' <summary>
        ''' Both factors apply: 10 DIP at DpiScale 2 with ChromeScale 0.8 gives 16 px. The gap and
        ''' content versions follow the same pattern with their own scales.
        ''' </summary>
        Friend Function ChromeDipToPx(value As Single) As Single
            Return SanitizeLength(value) * Me.DpiScale * Me.ChromeScale
        End Function

        Friend Function GapDipToPx(value As Single) As Single
            Return SanitizeLength(value) * Me.DpiScale * Me.GapScale
        End Function

        Friend Function ContentDipToPx(value As Single) As Single
            Return SanitizeLength(value) * Me.DpiScale * Me.ContentScale
        End Function

        ''' <summary>
        ''' Stays in DIP: 10 DIP with ChromeScale 0.8 gives 8 DIP, and passing that result to
        ''' DipToPx matches ChromeDipToPx(10).
        ''' </summary>
        Friend Function ScaleChromeDip(value As Single) As Single
            Return SanitizeLength(value) * Me.ChromeScale
        End Function

        Friend Function ScaleGapDip(value As Single) As Single
            Return SanitizeLength(value) * Me.GapScale
        End Function

        Friend Function ScaleContentDip(value As Single) As Single
            Return SanitizeLength(value) * Me.ContentScale
        End Function

        ''' <summary>
        ''' Zero stands in for NaN, infinite and negative input, both for the constructor's
        ''' available size and for every conversion method.
        ''' </summary>
        Private Shared Function SanitizeLength(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value < 0.0F Then Return 0.0F
            Return value
        End Function

        ''' <summary>
        ''' Unlike SanitizeLength, zero is rejected too, since a zero scale would erase every length
        ''' scaled by it.
        ''' </summary>
        Private Shared Function SanitizeScale(value As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return fallback
            Return value
        End Function

        ''' <summary>
        ''' NaN is handled before Math.Min and Math.Max because in .NET those return NaN when given
        ''' NaN.
        ''' </summary>
        Private Shared Function Clamp01(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then Return 0.0F
            Return Math.Min(1.0F, Math.Max(0.0F, value))
        End Function

        Private Shared Function SanitizeRect(rect As SKRect) As SKRect
            If rect.IsEmpty Then Return SKRect.Empty
            If Single.IsNaN(rect.Left) OrElse Single.IsNaN(rect.Top) OrElse Single.IsNaN(rect.Right) OrElse Single.IsNaN(rect.Bottom) Then Return SKRect.Empty
            If rect.Width < 0.0F OrElse rect.Height < 0.0F Then Return SKRect.Empty
            Return rect
        End Function
    End Class
End Namespace
