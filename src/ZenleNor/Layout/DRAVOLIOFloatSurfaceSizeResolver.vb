' Turns a floating surface kind (drop-down menu or list, tooltip, toast stack, message box, file
' picker, file explorer, or any other value) into a size result, and optionally into a centered
' rectangle. ResolveStandardSurface picks preferred, minimum and maximum sizes plus content and
' overflow insets per kind. It caps the preferred size at a share of the available space through
' ClampPreferred, then hands everything to DRAVOLIOSizeResolver.FromMeasured.
' ResolveCenteredBoundsLogical calls it with a rectangle's size and centers the desired size
' inside that rectangle. ResolveCenteredBoundsPixel converts pixel bounds to logical units at the
' origin, runs the logical path, then converts back and shifts by the pixel bounds' left and top
' edges.
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Layout

    ''' <summary>
    ''' Fixed size rules for each floating surface kind, handed to DRAVOLIOSizeResolver.FromMeasured.
    ''' Sizes here are in logical units; the pixel entry point converts at the edges.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOFloatSurfaceSizeResolver

        ''' <summary>
        ''' The private constructor keeps other code from creating instances; every member is
        ''' shared, so results depend only on the arguments.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Builds the size rules for one kind and delegates final sizing to FromMeasured; intent
        ''' passes through unchanged here, while the pixel entry point normalizes it first.
        ''' </summary>
        Friend Shared Function ResolveStandardSurface(
            kind As DRAVOLIOFloatSurfaceKind,
            context As DRAVOLIOSizeContext,
            availableSize As SKSize,
            intent As DRAVOLIOSize) As DRAVOLIOSizeResult

            ' The context must exist before ResolveAvailableSize runs, because that helper reads
            ' context.AvailableSize; a Nothing context is replaced by one at default density and
            ' scale 1.
            Dim resolvedContext = EnsureContext(context, availableSize)
            Dim resolvedAvailableSize = ResolveAvailableSize(resolvedContext, availableSize)

            Dim preferredSize As SKSize
            Dim minimumSize As SKSize
            ' Defaults for any kind that does not override them: no maximum on either axis, no
            ' content inset, the default overflow inset, and neither shrinking nor expanding.
            ' Tooltip, ToastStack and the fallback case keep canShrink and canExpand False.
            Dim maximumSize As SKSize = New SKSize(Single.PositiveInfinity, Single.PositiveInfinity)
            Dim contentInset As DRAVOLIOLayoutInset = DRAVOLIOLayoutInset.Empty
            Dim edgeInset As DRAVOLIOLayoutInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateCollectionVisualOverflowInset(DRAVOLIOFloatSurfaceSizeTokens.DefaultVisualOverflowDip)
            Dim canShrink = False
            Dim canExpand = False

            Select Case kind

                Case DRAVOLIOFloatSurfaceKind.DropDownMenu

                    ' Width is unbounded above but at least 180, height stays between the menu's
                    ' minimum and maximum tokens, and only shrinking is allowed.
                    preferredSize = ClampPreferred(New SKSize(DRAVOLIOFloatSurfaceSizeTokens.DropDownMenuPreferredWidthDip, DRAVOLIOFloatSurfaceSizeTokens.DropDownMenuPreferredHeightDip), resolvedAvailableSize, DRAVOLIOFloatSurfaceSizeTokens.DropDownMenuWidthRatio, DRAVOLIOFloatSurfaceSizeTokens.DropDownMenuHeightRatio)
                    minimumSize = New SKSize(180.0F, DRAVOLIOFloatSurfaceSizeTokens.DropDownMenuMinHeightDip)
                    maximumSize = New SKSize(Single.PositiveInfinity, DRAVOLIOFloatSurfaceSizeTokens.DropDownMenuMaxHeightDip)
                    contentInset = New DRAVOLIOLayoutInset(DRAVOLIOFloatSurfaceSizeTokens.DropDownMenuContentInsetDip)
                    canShrink = True

                Case DRAVOLIOFloatSurfaceKind.DropDownList

                    ' The preferred height of 260 equals the maximum height, so a list prefers its
                    ' tallest size unless the height ratio cap lowers it; the minimum is 120 by
                    ' 80.
                    preferredSize = ClampPreferred(New SKSize(DRAVOLIOFloatSurfaceSizeTokens.DropDownListPreferredWidthDip, 260F), resolvedAvailableSize, DRAVOLIOFloatSurfaceSizeTokens.DropDownListWidthRatio, DRAVOLIOFloatSurfaceSizeTokens.DropDownListHeightRatio)
                    minimumSize = New SKSize(120.0F, 80.0F)
                    maximumSize = New SKSize(Single.PositiveInfinity, 260.0F)
                    contentInset = New DRAVOLIOLayoutInset(DRAVOLIOFloatSurfaceSizeTokens.DropDownListContentInsetDip)
                    canShrink = True

                Case DRAVOLIOFloatSurfaceKind.Tooltip

                    ' Width is preferred at 320 and also capped at 320, height is preferred at 36
                    ' with a floor of 24; the inset alternates 10 and 6 in the same order the
                    ' toast case uses for PaddingX and PaddingY, and the tooltip has its own
                    ' overflow token.
                    preferredSize = ClampPreferred(New SKSize(320.0F, 36.0F), resolvedAvailableSize, DRAVOLIOFloatSurfaceSizeTokens.TooltipWidthRatio, DRAVOLIOFloatSurfaceSizeTokens.TooltipHeightRatio)
                    minimumSize = New SKSize(46.0F, 24.0F)
                    maximumSize = New SKSize(320.0F, Single.PositiveInfinity)
                    contentInset = New DRAVOLIOLayoutInset(10.0F, 6.0F, 10.0F, 6.0F)
                    edgeInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateCollectionVisualOverflowInset(DRAVOLIOFloatSurfaceSizeTokens.TooltipVisualOverflowDip)

                Case DRAVOLIOFloatSurfaceKind.ToastStack

                    ' Minimum size, maximum width and padding come from Values.ToastTokens rather
                    ' than the float-surface tokens; height has no maximum.
                    preferredSize = ClampPreferred(New SKSize(420.0F, 76.0F), resolvedAvailableSize, DRAVOLIOFloatSurfaceSizeTokens.ToastStackWidthRatio, DRAVOLIOFloatSurfaceSizeTokens.ToastStackHeightRatio)
                    minimumSize = New SKSize(Values.ToastTokens.MinWidth, Values.ToastTokens.MinHeight)
                    maximumSize = New SKSize(Values.ToastTokens.MaxWidth, Single.PositiveInfinity)
                    contentInset = New DRAVOLIOLayoutInset(Values.ToastTokens.PaddingX, Values.ToastTokens.PaddingY, Values.ToastTokens.PaddingX, Values.ToastTokens.PaddingY)
                    edgeInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateCollectionVisualOverflowInset(DRAVOLIOFloatSurfaceSizeTokens.ToastStackVisualOverflowDip)

                Case DRAVOLIOFloatSurfaceKind.MessageBox

                    ' The content inset comes from DRAVOLIOLayoutSurfaceResolver for the Dialog
                    ' role at the context's density, so padding here varies with density, and both
                    ' shrinking and expanding are allowed.
                    preferredSize = ClampPreferred(New SKSize(DRAVOLIOFloatSurfaceSizeTokens.MessageBoxPreferredWidthDip, DRAVOLIOFloatSurfaceSizeTokens.MessageBoxPreferredHeightDip), resolvedAvailableSize, DRAVOLIOFloatSurfaceSizeTokens.MessageBoxWidthRatio, DRAVOLIOFloatSurfaceSizeTokens.MessageBoxHeightRatio)
                    minimumSize = New SKSize(DRAVOLIOFloatSurfaceSizeTokens.MessageBoxMinWidthDip, DRAVOLIOFloatSurfaceSizeTokens.MessageBoxMinHeightDip)
                    maximumSize = New SKSize(DRAVOLIOFloatSurfaceSizeTokens.MessageBoxMaxWidthDip, Single.PositiveInfinity)
                    contentInset = DRAVOLIOLayoutSurfaceResolver.Resolve(DRAVOLIOLayoutSurfaceRole.Dialog, resolvedContext.Density).ContentInset
                    edgeInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateCollectionVisualOverflowInset(DRAVOLIOFloatSurfaceSizeTokens.MessageBoxVisualOverflowDip)
                    canShrink = True
                    canExpand = True

                Case DRAVOLIOFloatSurfaceKind.FilePicker

                    ' Same pattern as the message box, but with the FilePicker role and no maximum
                    ' on either axis.
                    preferredSize = ClampPreferred(New SKSize(DRAVOLIOFloatSurfaceSizeTokens.FilePickerPreferredWidthDip, DRAVOLIOFloatSurfaceSizeTokens.FilePickerPreferredHeightDip), resolvedAvailableSize, DRAVOLIOFloatSurfaceSizeTokens.FilePickerWidthRatio, DRAVOLIOFloatSurfaceSizeTokens.FilePickerHeightRatio)
                    minimumSize = New SKSize(DRAVOLIOFloatSurfaceSizeTokens.FilePickerMinWidthDip, DRAVOLIOFloatSurfaceSizeTokens.FilePickerMinHeightDip)
                    maximumSize = New SKSize(Single.PositiveInfinity, Single.PositiveInfinity)
                    contentInset = DRAVOLIOLayoutSurfaceResolver.Resolve(DRAVOLIOLayoutSurfaceRole.FilePicker, resolvedContext.Density).ContentInset
                    edgeInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateCollectionVisualOverflowInset(DRAVOLIOFloatSurfaceSizeTokens.FilePickerVisualOverflowDip)
                    canShrink = True
                    canExpand = True

                Case DRAVOLIOFloatSurfaceKind.FileExplorer

                    ' Borrows the PanelShell role's content inset at the context's density.
                    preferredSize = ClampPreferred(New SKSize(DRAVOLIOFloatSurfaceSizeTokens.FileExplorerPreferredWidthDip, DRAVOLIOFloatSurfaceSizeTokens.FileExplorerPreferredHeightDip), resolvedAvailableSize, DRAVOLIOFloatSurfaceSizeTokens.FileExplorerWidthRatio, DRAVOLIOFloatSurfaceSizeTokens.FileExplorerHeightRatio)
                    minimumSize = New SKSize(DRAVOLIOFloatSurfaceSizeTokens.FileExplorerMinWidthDip, DRAVOLIOFloatSurfaceSizeTokens.FileExplorerMinHeightDip)
                    maximumSize = New SKSize(Single.PositiveInfinity, Single.PositiveInfinity)
                    contentInset = DRAVOLIOLayoutSurfaceResolver.Resolve(DRAVOLIOLayoutSurfaceRole.PanelShell, resolvedContext.Density).ContentInset
                    edgeInset = DRAVOLIOIntrinsicControlSizeMetrics.CreateCollectionVisualOverflowInset(DRAVOLIOFloatSurfaceSizeTokens.FileExplorerVisualOverflowDip)
                    canShrink = True
                    canExpand = True

                Case Else

                    ' Kinds not listed get the fallback tokens for preferred and minimum size and
                    ' keep every other default.
                    preferredSize = ClampPreferred(New SKSize(DRAVOLIOFloatSurfaceSizeTokens.FallbackPreferredWidthDip, DRAVOLIOFloatSurfaceSizeTokens.FallbackPreferredHeightDip), resolvedAvailableSize, DRAVOLIOFloatSurfaceSizeTokens.FallbackWidthRatio, DRAVOLIOFloatSurfaceSizeTokens.FallbackHeightRatio)
                    minimumSize = New SKSize(DRAVOLIOFloatSurfaceSizeTokens.FallbackMinWidthDip, DRAVOLIOFloatSurfaceSizeTokens.FallbackMinHeightDip)

            End Select

            ' FromMeasured receives the already capped preferred size while the minimum is left as
            ' set, so a ratio cap can leave the preferred size below the minimum, for example a
            ' menu preferred below its 180 minimum width; settling that is left to FromMeasured.
            Return DRAVOLIOSizeResolver.FromMeasured(
                preferredSize,
                minimumSize,
                maximumSize,
                intent,
                resolvedContext,
                canShrink,
                canExpand,
                contentInset,
                edgeInset,
                DRAVOLIOLayoutInset.Empty,
                False)

        End Function

        ''' <summary>
        ''' Centers the surface's desired size inside availableBoundsLogical, using the rectangle's
        ''' own width and height as the available size.
        ''' </summary>
        Friend Shared Function ResolveCenteredBoundsLogical(
            kind As DRAVOLIOFloatSurfaceKind,
            context As DRAVOLIOSizeContext,
            availableBoundsLogical As SKRect,
            intent As DRAVOLIOSize) As SKRect

            ' Bounds one unit or less on either axis give Empty instead of a degenerate rectangle.
            If availableBoundsLogical.IsEmpty OrElse availableBoundsLogical.Width <= 1.0F OrElse availableBoundsLogical.Height <= 1.0F Then
                Return SKRect.Empty
            End If

            Dim result = ResolveStandardSurface(
                kind,
                context,
                New SKSize(availableBoundsLogical.Width, availableBoundsLogical.Height),
                intent)

            ' When no usable size comes back, the whole available rectangle is returned, so the
            ' caller gets a filling surface rather than nothing.
            If result Is Nothing OrElse Not result.HasUsableDesiredSize Then
                Return availableBoundsLogical
            End If

            ' The desired size is floored at 1 and capped at the bounds, and the leftover space is
            ' split evenly. For example, bounds 100,50 to 900,650 (800 by 600) and a desired size
            ' of 400 by 300 give left 100 + 400 * 0.5 = 300 and top 50 + 300 * 0.5 = 200, so the
            ' result is 300,200 to 700,500. A desired width of 1000 is cut to 800, and left stays
            ' at 100.
            Dim width = Math.Min(Math.Max(1.0F, result.DesiredSize.Width), Math.Max(1.0F, availableBoundsLogical.Width))
            Dim height = Math.Min(Math.Max(1.0F, result.DesiredSize.Height), Math.Max(1.0F, availableBoundsLogical.Height))
            Dim left = availableBoundsLogical.Left + (availableBoundsLogical.Width - width) * 0.5F
            Dim top = availableBoundsLogical.Top + (availableBoundsLogical.Height - height) * 0.5F

            Return New SKRect(left, top, left + width, top + height)

        End Function

        ''' <summary>
        ''' The pixel-space entry point works out the layout in logical units relative to a zero
        ''' origin, then maps it back onto the original pixel rectangle.
        ''' </summary>
        Friend Shared Function ResolveCenteredBoundsPixel(
            kind As DRAVOLIOFloatSurfaceKind,
            availableBoundsPx As SKRect,
            dpiScale As Single,
            intent As DRAVOLIOSize,
            Optional density As DRAVOLIOControlDensity = DRAVOLIOControlDensity.Default) As SKRect

            ' The scale is normalized before any use, so the context and both conversions below
            ' share the same value.
            Dim scale = DRAVOLIOLayoutDpiResolver.NormalizeScale(dpiScale, Nothing)

            If availableBoundsPx.IsEmpty OrElse availableBoundsPx.Width <= 1.0F OrElse availableBoundsPx.Height <= 1.0F Then
                Return SKRect.Empty
            End If

            ' The logical bounds start at 0,0, so the logical result is an offset within the area;
            ' only width and height are converted here.
            Dim logicalBounds = New SKRect(
                0.0F,
                0.0F,
                DRAVOLIOLayoutDpiResolver.PixelToLogical(availableBoundsPx.Width, scale),
                DRAVOLIOLayoutDpiResolver.PixelToLogical(availableBoundsPx.Height, scale))

            ' The context carries the logical size, the requested density and the normalized
            ' scale, so the density-dependent insets of the message box, file picker and file
            ' explorer follow the density argument.
            Dim context = New DRAVOLIOSizeContext(New SKSize(logicalBounds.Width, logicalBounds.Height), density, scale, Nothing)
            Dim logicalResult = ResolveCenteredBoundsLogical(
                kind,
                context,
                logicalBounds,
                DRAVOLIOSize.Normalize(intent))

            ' Stops on the logical Empty return and on a result only one unit wide or tall.
            If logicalResult.IsEmpty OrElse logicalResult.Width <= 1.0F OrElse logicalResult.Height <= 1.0F Then
                Return SKRect.Empty
            End If

            Dim pixelResult = DRAVOLIOLayoutDpiResolver.LogicalToPixel(logicalResult, scale)

            ' The pixel rectangle computed from the zero origin is shifted by the original left
            ' and top, which places it back inside availableBoundsPx.
            Return New SKRect(
                availableBoundsPx.Left + pixelResult.Left,
                availableBoundsPx.Top + pixelResult.Top,
                availableBoundsPx.Left + pixelResult.Right,
                availableBoundsPx.Top + pixelResult.Bottom)

        End Function

        ''' <summary>
        ''' Caps each preferred axis at a share of the available length: the capped value is
        ''' min(preferred, max(1, available * ratio)). For example, preferred 320, available 400 and
        ''' ratio 0.5 give min(320, 200) = 200. An axis whose available length is 1 or less, or
        ''' infinite, keeps its preferred value, so the infinity produced by ResolveAvailableSize
        ''' means no cap.
        ''' </summary>
        Private Shared Function ClampPreferred(
            preferred As SKSize,
            available As SKSize,
            widthRatio As Single,
            heightRatio As Single) As SKSize

            Dim width = Sanitize(preferred.Width)
            Dim height = Sanitize(preferred.Height)

            If available.Width > 1.0F AndAlso Not Single.IsInfinity(available.Width) Then
                Dim maxWidth = available.Width * SanitizeRatio(widthRatio, 1.0F)
                width = Math.Min(width, Math.Max(1.0F, maxWidth))
            End If

            If available.Height > 1.0F AndAlso Not Single.IsInfinity(available.Height) Then
                Dim maxHeight = available.Height * SanitizeRatio(heightRatio, 1.0F)
                height = Math.Min(height, Math.Max(1.0F, maxHeight))
            End If

            Return New SKSize(width, height)

        End Function

        ''' <summary>
        ''' An explicit positive available length wins over the context's length. When neither is
        ''' positive, or either is NaN, the axis becomes positive infinity, which ClampPreferred
        ''' reads as no limit. For example, availableSize 0 by 500 with a context of 1024 by 768
        ''' gives 1024 by 500.
        ''' </summary>
        Private Shared Function ResolveAvailableSize(context As DRAVOLIOSizeContext, availableSize As SKSize) As SKSize

            Dim width = If(availableSize.Width > 0.0F, availableSize.Width, context.AvailableSize.Width)
            Dim height = If(availableSize.Height > 0.0F, availableSize.Height, context.AvailableSize.Height)

            If Single.IsNaN(width) OrElse width <= 0.0F Then width = Single.PositiveInfinity
            If Single.IsNaN(height) OrElse height <= 0.0F Then height = Single.PositiveInfinity

            Return New SKSize(width, height)

        End Function

        Private Shared Function EnsureContext(context As DRAVOLIOSizeContext, availableSize As SKSize) As DRAVOLIOSizeContext

            If context IsNot Nothing Then Return context
            ' The available size is passed through
            ' DRAVOLIOIntrinsicControlSizeMetrics.ResolveAvailableSize, with default density and a
            ' scale of 1.
            Return New DRAVOLIOSizeContext(DRAVOLIOIntrinsicControlSizeMetrics.ResolveAvailableSize(Nothing, availableSize), DRAVOLIOControlDensity.Default, 1.0F, Nothing)

        End Function

        ''' <summary>
        ''' NaN, infinite, zero or negative lengths become 1, so a preferred axis is at least 1
        ''' before the cap is applied.
        ''' </summary>
        Private Shared Function Sanitize(value As Single) As Single

            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return value

        End Function

        ''' <summary>
        ''' Invalid ratios return the fallback, and valid ones are clamped to the range 0.05 to 1.
        ''' So 0.02 becomes 0.05 and 1.4 becomes 1, and the cap never exceeds the whole available
        ''' length.
        ''' </summary>
        Private Shared Function SanitizeRatio(value As Single, fallback As Single) As Single

            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return fallback
            Return Math.Max(0.05F, Math.Min(1.0F, value))

        End Function

    End Class

End Namespace
