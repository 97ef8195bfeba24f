Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Layout

    ''' <summary>
    ''' Same centring as DRAVOLIOFloatSurfaceSizeResolver, but the size comes from the surface's own
    ''' MeasureFloatSurface. Every failure gives Empty, never the full area.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatSurfaceSizeContractResolver

        ''' <summary>
        ''' The constructor is private and every member is Shared, so the class is never
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Turns the available pixel area into logical units, lets the surface measure itself
        ''' there, clamps the desired size into that area, converts it back to pixels and places it
        ''' at the centre of the available rectangle.
        ''' </summary>
        Friend Shared Function TryResolveCenteredBoundsPixel(
            surface As IMASFloatSurfaceSizeContract,
            context As DRAVOLIOSizeContext,
            availableBoundsPx As SKRect,
            dpiScale As Single,
            intent As DRAVOLIOSize) As SKRect

            If surface Is Nothing Then Return SKRect.Empty

            If availableBoundsPx.IsEmpty OrElse availableBoundsPx.Width <= 1.0F OrElse availableBoundsPx.Height <= 1.0F Then
                Return SKRect.Empty
            End If

            ' The same normalised scale is used for every conversion both ways, so logical and
            ' pixel sizes stay consistent with each other.
            Dim scale = DRAVOLIOLayoutDpiResolver.NormalizeScale(dpiScale, Nothing)
            Dim availableLogicalSize = New SKSize(
                DRAVOLIOLayoutDpiResolver.PixelToLogical(availableBoundsPx.Width, scale),
                DRAVOLIOLayoutDpiResolver.PixelToLogical(availableBoundsPx.Height, scale))

            ' Checked again after conversion, because the logical size can reach 1 or less even
            ' when the pixel size passed the first check.
            If availableLogicalSize.Width <= 1.0F OrElse availableLogicalSize.Height <= 1.0F Then Return SKRect.Empty

            ' A null context is replaced by one built from this call's logical size and scale.
            Dim resolvedContext = EnsureSizeContext(context, availableLogicalSize, scale)
            Dim result = surface.MeasureFloatSurface(
                resolvedContext,
                availableLogicalSize,
                DRAVOLIOSize.Normalize(intent))

            ' A null result or one without a usable desired size gives Empty rather than falling
            ' back to the whole area.
            If result Is Nothing OrElse Not result.HasUsableDesiredSize Then Return SKRect.Empty

            ' A desired width under 1 becomes 1, and one wider than the available logical width is
            ' capped to it, so the rectangle never overflows.
            Dim logicalWidth = Math.Min(
                Math.Max(1.0F, result.DesiredSize.Width),
                availableLogicalSize.Width)

            Dim logicalHeight = Math.Min(
                Math.Max(1.0F, result.DesiredSize.Height),
                availableLogicalSize.Height)

            Dim width = DRAVOLIOLayoutDpiResolver.LogicalToPixel(logicalWidth, scale)
            Dim height = DRAVOLIOLayoutDpiResolver.LogicalToPixel(logicalHeight, scale)

            ' The pixel size is checked once more after converting back.
            If width <= 1.0F OrElse height <= 1.0F Then Return SKRect.Empty

            ' Example: available 0,0,800,600 with a 400 by 300 result gives left 200 and top 150,
            ' so the rectangle is 200,150,600,450.
            Dim left = availableBoundsPx.Left + (availableBoundsPx.Width - width) * 0.5F
            Dim top = availableBoundsPx.Top + (availableBoundsPx.Height - height) * 0.5F

            Return New SKRect(left, top, left + width, top + height)

        End Function

        Private Shared Function EnsureSizeContext(
            context As DRAVOLIOSizeContext,
            availableLogicalSize As SKSize,
            dpiScale As Single) As DRAVOLIOSizeContext

            ' A supplied context is returned as is, even if its size or scale differs from these
            ' values.
            If context IsNot Nothing Then Return context
            ' The fallback density is DRAVOLIORuntimeSizeProfileService.Current, not Default as in the
            ' other resolvers.
            Return New DRAVOLIOSizeContext(availableLogicalSize, DRAVOLIORuntimeSizeProfileService.Current, dpiScale, Nothing)

        End Function

    End Class

End Namespace
