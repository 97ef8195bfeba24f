' Maps a surface layout kind (panel shell, card, group box, color picker or a fallback) to a size
' result. It chooses preferred and minimum sizes, insets and shrink or expand flags, then
' delegates to DRAVOLIOSizeResolver.FromMeasured. Resolve first makes sure a context, an available
' size and a characteristics object exist, then dispatches to one private builder per kind. Each
' builder caps its preferred size at a ratio of the available size with ClampPreferred. Panel
' shell and card take both insets from DRAVOLIOLayoutSurfaceResolver by density, the color picker
' takes only its overflow inset from there, and the group box uses the caller's inset.
Imports ZenleNor.Theming
Imports SkiaSharp

Namespace ZenleNor.Layout

    Friend NotInheritable Class DRAVOLIOSurfaceLayoutSizeResolver

        ''' <summary>
        ''' The private constructor prevents instances; every member is shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A Nothing characteristics argument is replaced with Empty, so the builders read its
        ''' properties without checks; the card builder ignores characteristics.
        ''' </summary>
        Friend Shared Function Resolve(
            kind As DRAVOLIOSurfaceLayoutKind,
            context As DRAVOLIOSizeContext,
            availableSize As SKSize,
            intent As DRAVOLIOSize,
            Optional characteristics As DRAVOLIOSurfaceLayoutCharacteristics = Nothing) As DRAVOLIOSizeResult

            ' EnsureContext runs first because ResolveAvailableSize reads the context's available
            ' size.
            Dim resolvedContext = EnsureContext(context, availableSize)
            Dim resolvedAvailableSize = ResolveAvailableSize(resolvedContext, availableSize)
            Dim resolvedCharacteristics = If(characteristics, DRAVOLIOSurfaceLayoutCharacteristics.Empty)

            Select Case kind

                Case DRAVOLIOSurfaceLayoutKind.PanelShell
                    Return ResolvePanelShell(resolvedContext, resolvedAvailableSize, intent, resolvedCharacteristics)

                Case DRAVOLIOSurfaceLayoutKind.Card
                    Return ResolveCard(resolvedContext, resolvedAvailableSize, intent)

                Case DRAVOLIOSurfaceLayoutKind.GroupBox
                    Return ResolveGroupBox(resolvedContext, resolvedAvailableSize, intent, resolvedCharacteristics)

                Case DRAVOLIOSurfaceLayoutKind.ColorPicker
                    Return ResolveColorPicker(resolvedContext, resolvedAvailableSize, intent, resolvedCharacteristics)

                Case Else
                    ' Kinds not listed use the fallback tokens and allow both shrinking and
                    ' expanding. They pass Nothing for the three insets and True as the final
                    ' flag, where every named kind passes False.
                    Return DRAVOLIOSizeResolver.FromMeasured(
                        ClampPreferred(New SKSize(DRAVOLIOSurfaceLayoutSizeTokens.FallbackPreferredWidthDip, DRAVOLIOSurfaceLayoutSizeTokens.FallbackPreferredHeightDip), resolvedAvailableSize, DRAVOLIOSurfaceLayoutSizeTokens.FallbackWidthRatio, DRAVOLIOSurfaceLayoutSizeTokens.FallbackHeightRatio),
                        New SKSize(DRAVOLIOSurfaceLayoutSizeTokens.FallbackMinWidthDip, DRAVOLIOSurfaceLayoutSizeTokens.FallbackMinHeightDip),
                        New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                        intent,
                        resolvedContext,
                        True,
                        True,
                        Nothing,
                        Nothing,
                        Nothing,
                        True)

            End Select

        End Function

        ''' <summary>
        ''' Empty outer bounds stay empty and a missing result leaves the bounds unchanged;
        ''' otherwise the result's content inset is removed from inside the rectangle.
        ''' </summary>
        Friend Shared Function ResolveContentBounds(outerBounds As SKRect, surfaceResult As DRAVOLIOSizeResult) As SKRect

            If outerBounds.IsEmpty Then Return SKRect.Empty
            If surfaceResult Is Nothing Then Return outerBounds

            Return DRAVOLIOLayoutInset.ApplyInside(outerBounds, surfaceResult.ContentInset)

        End Function

        ''' <summary>
        ''' Uses the same guards as ResolveContentBounds, but grows the rectangle outward by the
        ''' result's visual overflow inset.
        ''' </summary>
        Friend Shared Function ResolveVisualBounds(outerBounds As SKRect, surfaceResult As DRAVOLIOSizeResult) As SKRect

            If outerBounds.IsEmpty Then Return SKRect.Empty
            If surfaceResult Is Nothing Then Return outerBounds

            Return DRAVOLIOLayoutInset.ApplyOutside(outerBounds, surfaceResult.VisualOverflowInset)

        End Function

        Private Shared Function ResolvePanelShell(
            context As DRAVOLIOSizeContext,
            available As SKSize,
            intent As DRAVOLIOSize,
            characteristics As DRAVOLIOSurfaceLayoutCharacteristics) As DRAVOLIOSizeResult

            Dim metrics = DRAVOLIOLayoutSurfaceResolver.Resolve(DRAVOLIOLayoutSurfaceRole.PanelShell, context.Density)
            ' The header height is added to both the preferred and the minimum height, so
            ' HasHeader also raises the floor; at default density that is the body token plus 52.
            Dim headerHeight = If(characteristics.HasHeader, ResolvePanelShellHeaderHeight(context.Density), 0.0F)

            ' The ratio cap applies after the header is added, so in a short area the header and
            ' body share the capped height.
            Dim preferred = ClampPreferred(
                New SKSize(DRAVOLIOSurfaceLayoutSizeTokens.PanelShellPreferredWidthDip, DRAVOLIOSurfaceLayoutSizeTokens.PanelShellPreferredBodyHeightDip + headerHeight),
                available,
                widthRatio:=DRAVOLIOSurfaceLayoutSizeTokens.PanelShellWidthRatio,
                heightRatio:=DRAVOLIOSurfaceLayoutSizeTokens.PanelShellHeightRatio)

            Dim minimum = New SKSize(DRAVOLIOSurfaceLayoutSizeTokens.PanelShellMinWidthDip, DRAVOLIOSurfaceLayoutSizeTokens.PanelShellMinBodyHeightDip + headerHeight)

            Return DRAVOLIOSizeResolver.FromMeasured(
                preferred,
                minimum,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                context,
                True,
                True,
                metrics.ContentInset,
                metrics.VisualOverflowInset,
                DRAVOLIOLayoutInset.Empty,
                False)

        End Function

        Private Shared Function ResolveCard(
            context As DRAVOLIOSizeContext,
            available As SKSize,
            intent As DRAVOLIOSize) As DRAVOLIOSizeResult

            ' Size comes only from the card tokens, and both insets come from the Card role at the
            ' context's density.
            Dim metrics = DRAVOLIOLayoutSurfaceResolver.Resolve(DRAVOLIOLayoutSurfaceRole.Card, context.Density)

            Return DRAVOLIOSizeResolver.FromMeasured(
                ClampPreferred(New SKSize(DRAVOLIOSurfaceLayoutSizeTokens.CardPreferredWidthDip, DRAVOLIOSurfaceLayoutSizeTokens.CardPreferredHeightDip), available, DRAVOLIOSurfaceLayoutSizeTokens.CardWidthRatio, DRAVOLIOSurfaceLayoutSizeTokens.CardHeightRatio),
                New SKSize(DRAVOLIOSurfaceLayoutSizeTokens.CardMinWidthDip, DRAVOLIOSurfaceLayoutSizeTokens.CardMinHeightDip),
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                context,
                True,
                True,
                metrics.ContentInset,
                metrics.VisualOverflowInset,
                DRAVOLIOLayoutInset.Empty,
                False)

        End Function

        Private Shared Function ResolveGroupBox(
            context As DRAVOLIOSizeContext,
            available As SKSize,
            intent As DRAVOLIOSize,
            characteristics As DRAVOLIOSurfaceLayoutCharacteristics) As DRAVOLIOSizeResult

            Dim contentInset = characteristics.ContentInset
            ' The preferred width covers the title, the side insets and 64 more, but is at least
            ' 280. For example, a title of 200 with insets of 12 on each side gives 200 + 24 + 64
            ' = 288. The height is the vertical insets plus 96, but at least 160, so insets of 12
            ' give 120 and then 160.
            Dim preferredWidth = Math.Max(
                280.0F,
                SanitizeLength(characteristics.TitleWidth, 0.0F) + contentInset.Left + contentInset.Right + 64.0F)
            Dim preferredHeight = Math.Max(
                160.0F,
                contentInset.Top + contentInset.Bottom + 96.0F)

            ' A known existing size above 1 can only raise the preferred size, never lower it.
            Dim existing = characteristics.ExistingSize
            If existing.Width > 1.0F AndAlso Not Single.IsInfinity(existing.Width) Then
                preferredWidth = Math.Max(preferredWidth, existing.Width)
            End If

            If existing.Height > 1.0F AndAlso Not Single.IsInfinity(existing.Height) Then
                preferredHeight = Math.Max(preferredHeight, existing.Height)
            End If

            ' The ratio cap runs after the existing size is merged, so a large existing size can
            ' still be cut back to the available share.
            Dim preferred = ClampPreferred(
                New SKSize(preferredWidth, preferredHeight),
                available,
                widthRatio:=DRAVOLIOSurfaceLayoutSizeTokens.GroupBoxWidthRatio,
                heightRatio:=DRAVOLIOSurfaceLayoutSizeTokens.GroupBoxHeightRatio)

            ' The minimum height is the vertical insets plus 24 with a floor of 72, so insets of
            ' 12 give 48 and then 72; the minimum width is fixed at 160.
            Dim minimumHeight = Math.Max(72.0F, contentInset.Top + contentInset.Bottom + 24.0F)
            Dim minimum = New SKSize(160.0F, minimumHeight)
            Dim edgeInset = If(characteristics.HasShadow,
                DRAVOLIOIntrinsicControlSizeMetrics.CreateCollectionVisualOverflowInset(10.0F),
                DRAVOLIOLayoutInset.Empty)

            Return DRAVOLIOSizeResolver.FromMeasured(
                preferred,
                minimum,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                context,
                True,
                True,
                contentInset,
                edgeInset,
                DRAVOLIOLayoutInset.Empty,
                False)

        End Function

        Private Shared Function ResolveColorPicker(
            context As DRAVOLIOSizeContext,
            available As SKSize,
            intent As DRAVOLIOSize,
            characteristics As DRAVOLIOSurfaceLayoutCharacteristics) As DRAVOLIOSizeResult

            Dim metrics = DRAVOLIOLayoutSurfaceResolver.Resolve(DRAVOLIOLayoutSurfaceRole.Card, context.Density)
            ' The apply option raises the preferred height from 334 to 376. The minimum evaluates
            ' to 300 by 334 whether or not the option is shown. Neither shrinking nor expanding is
            ' allowed, and the content inset is a fixed 12, while the overflow inset comes from
            ' the Card role.
            Dim applyHeight = If(characteristics.ShowApplyOption, 42.0F, 0.0F)

            Dim preferred = ClampPreferred(
                New SKSize(300.0F, 334.0F + applyHeight),
                available,
                widthRatio:=DRAVOLIOSurfaceLayoutSizeTokens.ColorPickerWidthRatio,
                heightRatio:=DRAVOLIOSurfaceLayoutSizeTokens.ColorPickerHeightRatio)

            Dim minimum = New SKSize(
                Math.Max(300.0F, 150.0F),
                Math.Max(334.0F, 196.0F))

            Return DRAVOLIOSizeResolver.FromMeasured(
                preferred,
                minimum,
                New SKSize(Single.PositiveInfinity, Single.PositiveInfinity),
                intent,
                context,
                False,
                False,
                New DRAVOLIOLayoutInset(12.0F),
                metrics.VisualOverflowInset,
                DRAVOLIOLayoutInset.Empty,
                False)

        End Function

        ''' <summary>
        ''' Compact gives 42, Touch and Large give 62, and every other density, including Default,
        ''' gives 52.
        ''' </summary>
        Private Shared Function ResolvePanelShellHeaderHeight(density As DRAVOLIOControlDensity) As Single

            Select Case density
                Case DRAVOLIOControlDensity.Compact
                    Return 42.0F

                Case DRAVOLIOControlDensity.Touch, DRAVOLIOControlDensity.Large
                    Return 62.0F

                Case Else
                    Return 52.0F

            End Select

        End Function

        ''' <summary>
        ''' Invalid preferred lengths become 1, and each axis with a finite available length above 1
        ''' is capped at max(1, available * ratio). For example, preferred width 300, available 500
        ''' and ratio 0.5 give 250.
        ''' </summary>
        Private Shared Function ClampPreferred(
            preferred As SKSize,
            available As SKSize,
            widthRatio As Single,
            heightRatio As Single) As SKSize

            Dim width = SanitizeLength(preferred.Width, 1.0F)
            Dim height = SanitizeLength(preferred.Height, 1.0F)

            If available.Width > 1.0F AndAlso Not Single.IsInfinity(available.Width) Then
                width = Math.Min(width, Math.Max(1.0F, available.Width * SanitizeRatio(widthRatio)))
            End If

            If available.Height > 1.0F AndAlso Not Single.IsInfinity(available.Height) Then
                height = Math.Min(height, Math.Max(1.0F, available.Height * SanitizeRatio(heightRatio)))
            End If

            Return New SKSize(width, height)

        End Function

        ''' <summary>
        ''' Uses a two-stage fallback per axis: the explicit length, then the context's length, then
        ''' positive infinity when both are NaN or non-positive. A positive infinite input passes
        ''' through as unbounded. For example, an explicit size of -5 by 400 with a context of 0 by
        ''' 600 gives infinity by 400.
        ''' </summary>
        Private Shared Function ResolveAvailableSize(context As DRAVOLIOSizeContext, availableSize As SKSize) As SKSize

            Dim width = availableSize.Width
            Dim height = availableSize.Height

            If Single.IsNaN(width) OrElse width <= 0.0F OrElse Single.IsNegativeInfinity(width) Then
                width = context.AvailableSize.Width
            End If

            If Single.IsNaN(height) OrElse height <= 0.0F OrElse Single.IsNegativeInfinity(height) Then
                height = context.AvailableSize.Height
            End If

            If Single.IsNaN(width) OrElse width <= 0.0F OrElse Single.IsNegativeInfinity(width) Then
                width = Single.PositiveInfinity
            End If

            If Single.IsNaN(height) OrElse height <= 0.0F OrElse Single.IsNegativeInfinity(height) Then
                height = Single.PositiveInfinity
            End If

            Return New SKSize(width, height)

        End Function

        Private Shared Function EnsureContext(context As DRAVOLIOSizeContext, availableSize As SKSize) As DRAVOLIOSizeContext

            ' Without a context, one is built at default density and a scale of 1, from the
            ' available size passed through
            ' DRAVOLIOIntrinsicControlSizeMetrics.ResolveAvailableSize.
            If context IsNot Nothing Then Return context
            Return New DRAVOLIOSizeContext(
                DRAVOLIOIntrinsicControlSizeMetrics.ResolveAvailableSize(Nothing, availableSize),
                DRAVOLIOControlDensity.Default,
                1.0F,
                Nothing)

        End Function

        ''' <summary>
        ''' Returns the fallback for NaN, infinite, zero or negative values; ClampPreferred uses 1
        ''' and the group box title width uses 0.
        ''' </summary>
        Private Shared Function SanitizeLength(value As Single, fallback As Single) As Single

            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return fallback
            Return value

        End Function

        ''' <summary>
        ''' Invalid ratios become 1 and valid ones are clamped to the range 0.05 to 1, so a cap
        ''' never exceeds the available length.
        ''' </summary>
        Private Shared Function SanitizeRatio(value As Single) As Single

            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then Return 1.0F
            Return Math.Max(0.05F, Math.Min(1.0F, value))

        End Function

    End Class

End Namespace
