' Turns a responsive layout profile into the pixel sizes a list box draws with: DPI scale, row
' height, inner surface padding and whether collapsed mode applies. Callers either pass a theme
' context, available bounds and a size intent, which the resolver turns into a profile using the
' shared thresholds, or they pass a profile directly. Both routes end in the profile overload of
' Create. A missing profile falls back to one resolved from an empty logical size and the default
' size intent. Profile scales are clamped before they multiply the collection tokens.
Imports SkiaSharp
Imports ZenleNor.Layout
Imports ZenleNor.Theming
Imports ZenleNor.Values

Namespace ZenleNor.Components
    Friend NotInheritable Class DRAVOLIOListBoxLayoutPlan

        '#Region "Shared Responsive Thresholds"
        Friend Shared ReadOnly Thresholds As DRAVOLIOResponsiveLayoutThresholds =
            New DRAVOLIOResponsiveLayoutThresholds(
                260.0F,
                220.0F,
                200.0F,
                150.0F,
                140.0F,
                92.0F,
                82.0F,
                42.0F)
        '#End Region

        Friend ReadOnly Property ResponsiveProfile As DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property RowHeightPx As Single
        Friend ReadOnly Property SurfacePaddingPx As Single
        Friend ReadOnly Property IsCollapsed As Boolean

        ''' <summary>
        ''' The constructor repeats the null fallback, so a plan always has a profile. Row height is
        ''' floored at 1 px, so a row always has positive height, and padding is floored at 0, so it
        ''' is never negative.
        ''' </summary>
        Private Sub New(profile As DRAVOLIOResponsiveLayoutProfile,
                        rowHeightPx As Single,
                        surfacePaddingPx As Single)
            Dim p As DRAVOLIOResponsiveLayoutProfile =
                If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SKSize.Empty,
                    DRAVOLIOSize.Default,
                    Thresholds))

            Me.ResponsiveProfile = p
            Me.Dpi = p.DpiScale
            Me.RowHeightPx = Math.Max(1.0F, rowHeightPx)
            Me.SurfacePaddingPx = Math.Max(0.0F, surfacePaddingPx)
            ' This uses the same mode test that Create uses to shrink the scales, so the flag and
            ' the computed sizes agree.
            Me.IsCollapsed = p.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed
        End Sub

        Friend Shared Function Create(ctx As JalriRexContext,
                                      availableBoundsPx As SKRect,
                                      sizeIntent As DRAVOLIOSize) As DRAVOLIOListBoxLayoutPlan
            ' The theme route resolves a profile from the context, the pixel bounds and the size
            ' intent, then sizes it like any passed-in profile.
            Return Create(DRAVOLIOResponsiveLayoutResolver.FromTheme(
                ctx,
                availableBoundsPx,
                sizeIntent,
                Thresholds))
        End Function

        Friend Shared Function Create(profile As DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOListBoxLayoutPlan
            Dim p As DRAVOLIOResponsiveLayoutProfile =
                If(profile, DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                    DRAVOLIOSizeLayoutIntegrationContext.Empty,
                    SKSize.Empty,
                    DRAVOLIOSize.Default,
                    Thresholds))

            ' Clamping keeps odd profile scales bounded. For example, a content scale of 1.5
            ' becomes 1.28, 0.3 becomes 0.62, and NaN or 0 becomes 1.0.
            Dim contentScale As Single = ClampScale(p.ContentScale, 0.62F, 1.28F)
            Dim chromeScale As Single = ClampScale(p.ChromeScale, 0.62F, 1.24F)

            ' Collapsed mode caps the scales after clamping, so a content scale of 1.0 drops to
            ' 0.68 and a chrome scale of 1.2 drops to 0.66.
            If p.Mode = DRAVOLIOResponsiveLayoutMode.Collapsed Then
                contentScale = Math.Min(contentScale, 0.68F)
                chromeScale = Math.Min(chromeScale, 0.66F)
            End If

            Dim baseRowHeightDip As Single =
                CollectionTokens.RowHeightDip(DRAVOLIOListTreeIconSizeMode.Medium)

            ' The row height is the scaled medium-icon row height, but never less than the minimum
            ' row token at the current DPI. At DPI 2 and content scale 0.68, it is the larger of 2
            ' × minimum and 1.36 × base.
            Dim rowHeightPx As Single =
                Math.Max(
                    CollectionTokens.RowMinHeightDip * p.DpiScale,
                    baseRowHeightDip * p.DpiScale * contentScale)

            Dim surfacePaddingPx As Single =
                CollectionTokens.SurfaceInnerPaddingDip * p.DpiScale * chromeScale

            Return New DRAVOLIOListBoxLayoutPlan(
                p,
                rowHeightPx,
                surfacePaddingPx)
        End Function

        ''' <summary>
        ''' Any NaN, infinite, zero or negative scale maps to the neutral 1.0 rather than to the
        ''' minimum. Valid values are clamped into the range.
        ''' </summary>
        Private Shared Function ClampScale(value As Single,
                                           minValue As Single,
                                           maxValue As Single) As Single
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
