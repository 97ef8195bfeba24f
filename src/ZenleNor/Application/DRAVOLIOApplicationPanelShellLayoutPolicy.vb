Namespace ZenleNor.Application
    ''' <summary>
    ''' Shared-only holder for the selection panel's chrome and spacing metrics. The private
    ''' constructor keeps it from being created.
    ''' </summary>
    Friend NotInheritable Class DRAVOLIOApplicationPanelShellLayoutPolicy
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A null options object is ignored and nothing is set. The same holds for each Configure
        ''' and Apply method below.
        ''' </summary>
        Friend Shared Sub ConfigureSelectionPanelChrome(panelOptions As DRAVOLIOApplicationPanelShellOptions)
            If panelOptions Is Nothing Then Return

            ' The scrollbar inset comes from the shared size tokens, like every other metric in
            ' this class, so changing that token changes every selection panel configured through
            ' this method.
            panelOptions.Content.ScrollbarEdgeInsetPx = DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelScrollbarEdgeInsetDip
            ' Everything inside the With block is set on the object that UseScrollableGroupBox
            ' returns when called with Nothing; VB evaluates the With expression once and the
            ' block reuses that one result.
            With panelOptions.Content.UseScrollableGroupBox(Nothing)
                .Surface = DRAVOLIOApplicationPanelShellContentGroupBox.SurfaceKind.TransparentFrame
                .SetPadding(DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelGroupBoxPaddingHorizontalDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelGroupBoxPaddingVerticalDip)
                .BorderStrength = DRAVOLIOApplicationPanelShellContentGroupBox.BorderStrengthKind.Level2
                ' Selection panel uses theme-surface rendering here so each
                ' vertical theme can show its own border glow through the panel's
                ' material surface.
                .DrawShadow = False
                ' Of the three Draw flags only the border is switched on, so the panel edge is
                ' marked by the border alone, with no shadow under it and no separator line.
                .DrawPremiumBorder = True
                .DrawSeparator = False
            End With
        End Sub

        ''' <summary>
        ''' hasToolbar decides two things here, the toolbar's visibility and the content gap; the
        ''' button height, width and gap are applied in both cases.
        ''' </summary>
        Friend Shared Sub ConfigureSelectionPanelToolbar(panelOptions As DRAVOLIOApplicationPanelShellOptions, hasToolbar As Boolean)
            If panelOptions Is Nothing Then Return

            panelOptions.Toolbar.Visible = hasToolbar
            ' Alignment is fixed to Start and does not depend on hasToolbar, matching the footer
            ' configured below.
            panelOptions.Toolbar.Alignment = DRAVOLIOApplicationPanelShellAlignment.Start
            ' One constant feeds the first and third metrics so the two values cannot drift apart.
            Const selectionToolbarActionHeight As Single = 36.0F
            ' With no toolbar, the last metric drops to 0 while the other metrics are still set.
            panelOptions.Toolbar.ConfigureActionMetrics(selectionToolbarActionHeight, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelToolbarButtonWidthDip, selectionToolbarActionHeight, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelToolbarButtonGapDip, If(hasToolbar, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelToolbarContentGapDip, 0.0F))
        End Sub

        ''' <summary>
        ''' Unlike the toolbar, the footer takes no flag: it is always made visible and always gets
        ''' its content gap from the tokens, never 0.
        ''' </summary>
        Friend Shared Sub ConfigureSelectionPanelFooter(panelOptions As DRAVOLIOApplicationPanelShellOptions)
            If panelOptions Is Nothing Then Return

            panelOptions.Footer.Visible = True
            panelOptions.Footer.Alignment = DRAVOLIOApplicationPanelShellAlignment.Start
            ' The footer has its own height constant, 38, separate from the toolbar's 36, so one
            ' bar's action height can change without moving the other's; as with the toolbar, it
            ' fills both the first and third metric slots.
            Const selectionFooterActionHeight As Single = 38.0F
            panelOptions.Footer.ConfigureActionMetrics(selectionFooterActionHeight, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelFooterButtonWidthDip, selectionFooterActionHeight, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelFooterButtonGapDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelFooterContentGapDip)
        End Sub

        ''' <summary>
        ''' Each preset maps to one token family, passed to ConfigureSurfaceSize as minimum width,
        ''' minimum height, maximum width, maximum height, width ratio and height ratio in that
        ''' order; for example, Wide sends the six SelectionPanelWide tokens.
        ''' </summary>
        Friend Shared Sub ApplySelectionPanelSizePreset(panelOptions As DRAVOLIOApplicationPanelShellOptions, preset As DRAVOLIOSelectionPanelSizePreset)
            If panelOptions Is Nothing Then Return

            ' Case Else covers every preset not listed here. That includes DialogLarge, which is
            ' the default SizePreset in the selection options.
            Select Case preset
                Case DRAVOLIOSelectionPanelSizePreset.Compact
                    panelOptions.ConfigureSurfaceSize(DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelCompactMinWidthDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelCompactMinHeightDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelCompactMaxWidthDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelCompactMaxHeightDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelCompactWidthRatio, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelCompactHeightRatio)
                Case DRAVOLIOSelectionPanelSizePreset.Wide
                    panelOptions.ConfigureSurfaceSize(DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelWideMinWidthDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelWideMinHeightDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelWideMaxWidthDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelWideMaxHeightDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelWideWidthRatio, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelWideHeightRatio)
                Case DRAVOLIOSelectionPanelSizePreset.Default
                    panelOptions.ConfigureSurfaceSize(DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelDefaultMinWidthDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelDefaultMinHeightDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelDefaultMaxWidthDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelDefaultMaxHeightDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelDefaultWidthRatio, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelDefaultHeightRatio)
                ' A preset added to the enum without its own Case falls through to the Fallback
                ' tokens rather than failing, so it gets fallback sizing until a case is written
                ' for it.
                Case Else
                    panelOptions.ConfigureSurfaceSize(DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelFallbackMinWidthDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelFallbackMinHeightDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelFallbackMaxWidthDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelFallbackMaxHeightDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelFallbackWidthRatio, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelFallbackHeightRatio)
            End Select
        End Sub

        ''' <summary>
        ''' Returns the height to reserve for the description: 0 when there is none, otherwise one
        ''' of two token heights chosen by comparing the content width with the narrow-width
        ''' cut-off.
        ''' </summary>
        Friend Shared Function SelectionPanelDescriptionHeight(contentWidthPx As Single, hasDescription As Boolean) As Single
            ' The flag is checked first, so with no description the width is never read, and any
            ' width, including 0 or a negative value, yields 0.
            If Not hasDescription Then
                Return 0.0F
            End If

            ' The cut-off is exclusive. Content 519.9px wide gets 44, and exactly 520px gets 28.
            Return If(contentWidthPx < DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelNarrowDescriptionWidthDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelNarrowDescriptionHeightDip, DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelDefaultDescriptionHeightDip)
        End Function

        ''' <summary>
        ''' The fixed metrics below are kept as functions so every caller reads the same value from
        ''' one place.
        ''' </summary>
        Friend Shared Function SelectionPanelCountRowHeight() As Single
            Return DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelCountRowHeightDip
        End Function

        Friend Shared Function SelectionPanelScrollTopGap() As Single
            Return DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelScrollTopGapDip
        End Function

        Friend Shared Function SelectionPanelColumnGap() As Single
            Return DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelColumnGapDip
        End Function

        Friend Shared Function SelectionPanelRowHeight() As Single
            Return DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelRowHeightDip
        End Function

        Friend Shared Function SelectionPanelRowGap() As Single
            Return DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelRowGapDip
        End Function

        ''' <summary>
        ''' The rail width is read from a token, not measured from a live scrollbar.
        ''' </summary>
        Friend Shared Function SelectionPanelEstimatedScrollRailWidth() As Single
            Return DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelEstimatedScrollRailWidthDip
        End Function

        Friend Shared Function SelectionPanelContentLeftPad() As Single
            Return DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelContentLeftPadDip
        End Function

        Friend Shared Function SelectionPanelMinimumColumnWidth() As Single
            Return DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelMinimumColumnWidthDip
        End Function

        Friend Shared Function SelectionPanelDescriptionBottomGap() As Single
            Return DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelDescriptionBottomGapDip
        End Function

        ''' <summary>
        ''' Unlike the Single metrics above, this function and the next return Integer counts taken
        ''' straight from the size tokens.
        ''' </summary>
        Friend Shared Function SelectionPanelGridThresholdItemCount() As Integer
            Return DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelGridThresholdItemCount
        End Function

        ''' <summary>
        ''' Like the other accessors, it has no parameters and no branches, so it returns the same
        ''' token value on every call.
        ''' </summary>
        Friend Shared Function SelectionPanelGridColumnCount() As Integer
            Return DRAVOLIOApplicationSurfaceSizeTokens.SelectionPanelGridColumnCount
        End Function
    End Class
End Namespace
