' Turns a responsive layout profile into a fixed set of pixel metrics for a combo box and its
' dropdown popup. The bounds-based Create resolves a profile from the theme using the shared
' Thresholds, then hands off to the profile-based Create. That overload falls back to a default
' profile when given Nothing. It picks a metric scale and popup height limits in DIP by layout
' mode, converts them to pixels, and passes everything to the private constructor. The constructor
' clamps the values once more and stores them in read-only properties, so a plan never changes
' after it is built.
Imports SkiaSharp

Namespace ZenleNor.Components

    Friend NotInheritable Class DRAVOLIOComboBoxLayoutPlan

        ''' <summary>
        ''' Clamps every input, so callers can pass raw values. A non-finite or non-positive dpi
        ''' becomes 1. The metric scale is forced into [0.68, 1.22], and MetricDpi is their product.
        ''' For example, dpi 1.5 with metricScale 0.6 gives a scale of 0.68 and a MetricDpi of 1.02.
        ''' </summary>
        Private Sub New(profile As Layout.DRAVOLIOResponsiveLayoutProfile,
                        dpi As Single,
                        metricScale As Single,
                        dropGapPx As Single,
                        popupMaxHeightPx As Single,
                        popupMinHeightPx As Single,
                        collapsePopup As Boolean)
            Me.ResponsiveProfile = profile
            Me.Dpi = SanitizeScale(dpi, 1.0F)
            Me.MetricScale = Math.Min(1.22F, Math.Max(0.68F, SanitizeScale(metricScale, 1.0F)))
            Me.MetricDpi = Me.Dpi * Me.MetricScale
            Me.DropGapPx = Math.Max(0.0F, dropGapPx)
            Me.PopupMaxHeightPx = Math.Max(1.0F, popupMaxHeightPx)
            ' The minimum is capped by the already-clamped maximum, so it can never exceed it. For
            ' example, a max of 50 and a min of 80 store 50 for both.
            Me.PopupMinHeightPx = Math.Max(1.0F, Math.Min(popupMinHeightPx, Me.PopupMaxHeightPx))
            Me.CollapsePopup = collapsePopup
        End Sub

        Friend ReadOnly Property ResponsiveProfile As Layout.DRAVOLIOResponsiveLayoutProfile
        Friend ReadOnly Property Dpi As Single
        Friend ReadOnly Property MetricScale As Single
        Friend ReadOnly Property MetricDpi As Single
        Friend ReadOnly Property DropGapPx As Single
        Friend ReadOnly Property PopupMaxHeightPx As Single
        Friend ReadOnly Property PopupMinHeightPx As Single
        Friend ReadOnly Property CollapsePopup As Boolean

        ''' <summary>
        ''' Shared so both Create paths resolve profiles against the same eight values.
        ''' </summary>
        Friend Shared ReadOnly Thresholds As New Layout.DRAVOLIOResponsiveLayoutThresholds(
            260.0F,
            42.0F,
            200.0F,
            34.0F,
            140.0F,
            26.0F,
            84.0F,
            18.0F)

        Friend Shared Function Create(ctx As Theming.JalriRexContext,
                                      availableBoundsPx As SKRect,
                                      sizeIntent As Layout.DRAVOLIOSize) As DRAVOLIOComboBoxLayoutPlan
            Dim profile = Layout.DRAVOLIOResponsiveLayoutResolver.FromTheme(
                ctx,
                availableBoundsPx,
                sizeIntent,
                Thresholds)

            Return Create(profile)
        End Function

        Friend Shared Function Create(profile As Layout.DRAVOLIOResponsiveLayoutProfile) As DRAVOLIOComboBoxLayoutPlan
            ' A Nothing profile is replaced by one built from an empty context, an empty size and
            ' the default size intent. Everything below therefore works on a non-null profile.
            Dim resolvedProfile = If(profile,
                                     Layout.DRAVOLIOResponsiveLayoutResolver.FromLogicalSize(
                                        Layout.DRAVOLIOSizeLayoutIntegrationContext.Empty,
                                        SKSize.Empty,
                                        Layout.DRAVOLIOSize.Default,
                                        Thresholds))
            Dim dpi = resolvedProfile.DpiScale
            Dim metricScale = ResolveMetricScale(resolvedProfile)
            Dim popupMaxDip = ResolvePopupMaxHeightDip(resolvedProfile)
            Dim popupMinDip = ResolvePopupMinHeightDip(resolvedProfile)

            ' The drop gap is converted with GapDipToPx, while both popup heights use
            ' ContentDipToPx. Keep each value with its own converter when adding fields.
            Return New DRAVOLIOComboBoxLayoutPlan(
                resolvedProfile,
                dpi,
                metricScale,
                resolvedProfile.GapDipToPx(Values.ComboBoxTokens.DropGapDip),
                resolvedProfile.ContentDipToPx(popupMaxDip),
                resolvedProfile.ContentDipToPx(popupMinDip),
                resolvedProfile.Mode = Layout.DRAVOLIOResponsiveLayoutMode.Collapsed)
        End Function

        Private Shared Function ResolveMetricScale(profile As Layout.DRAVOLIOResponsiveLayoutProfile) As Single
            If profile Is Nothing Then Return 1.0F

            ' Takes the smaller of the chrome and content scales, caps Collapsed mode at 0.72,
            ' then applies the same [0.68, 1.22] range as the constructor. For example, chrome 1.1
            ' and content 0.9 give 0.9, or 0.72 when collapsed, and a scale of 0.5 is raised to
            ' 0.68.
            Dim contentScale = Math.Min(profile.ChromeScale, profile.ContentScale)
            If profile.Mode = Layout.DRAVOLIOResponsiveLayoutMode.Collapsed Then
                contentScale = Math.Min(contentScale, 0.72F)
            End If

            Return Math.Min(1.22F, Math.Max(0.68F, contentScale))
        End Function

        Private Shared Function ResolvePopupMaxHeightDip(profile As Layout.DRAVOLIOResponsiveLayoutProfile) As Single
            If profile Is Nothing Then Return Values.ComboBoxTokens.DropMaxHeightDip

            ' Each non-Full mode caps the token at a smaller DIP height, and Math.Min means the
            ' token is never raised. Any mode not listed, Collapsed included, falls to the 76 cap.
            Select Case profile.Mode
                Case Layout.DRAVOLIOResponsiveLayoutMode.Full
                    Return Values.ComboBoxTokens.DropMaxHeightDip
                Case Layout.DRAVOLIOResponsiveLayoutMode.Dense
                    Return Math.Min(224.0F, Values.ComboBoxTokens.DropMaxHeightDip)
                Case Layout.DRAVOLIOResponsiveLayoutMode.Compact
                    Return Math.Min(176.0F, Values.ComboBoxTokens.DropMaxHeightDip)
                Case Layout.DRAVOLIOResponsiveLayoutMode.Minimal
                    Return Math.Min(124.0F, Values.ComboBoxTokens.DropMaxHeightDip)
                Case Else
                    Return Math.Min(76.0F, Values.ComboBoxTokens.DropMaxHeightDip)
            End Select
        End Function

        Private Shared Function ResolvePopupMinHeightDip(profile As Layout.DRAVOLIOResponsiveLayoutProfile) As Single
            If profile Is Nothing Then Return Values.ComboBoxTokens.DropMinHeightDip
            ' Only Collapsed (42) and Minimal (56) lower the minimum. Every other mode keeps the
            ' token value.
            If profile.Mode = Layout.DRAVOLIOResponsiveLayoutMode.Collapsed Then
                Return Math.Min(42.0F, Values.ComboBoxTokens.DropMinHeightDip)
            End If
            If profile.Mode = Layout.DRAVOLIOResponsiveLayoutMode.Minimal Then
                Return Math.Min(56.0F, Values.ComboBoxTokens.DropMinHeightDip)
            End If
            Return Values.ComboBoxTokens.DropMinHeightDip
        End Function

        ''' <summary>
        ''' Treats NaN, either infinity, zero and negatives as invalid and returns the fallback
        ''' instead.
        ''' </summary>
        Private Shared Function SanitizeScale(value As Single, fallback As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) OrElse value <= 0.0F Then
                Return fallback
            End If
            Return value
        End Function

    End Class

End Namespace
