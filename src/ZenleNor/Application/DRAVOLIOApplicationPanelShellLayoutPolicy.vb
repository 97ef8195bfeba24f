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

            panelOptions.Content.ScrollbarEdgeInsetPx = 6.0F
            With panelOptions.Content.UseScrollableGroupBox(Nothing)
                .Surface = DRAVOLIOApplicationPanelShellContentGroupBox.SurfaceKind.TransparentFrame
                .SetPadding(14.0F, 12.0F)
                .BorderStrength = DRAVOLIOApplicationPanelShellContentGroupBox.BorderStrengthKind.Level2
                ' Selection panel uses theme-surface rendering here so each
                ' vertical theme can show its own border glow through the panel's
                ' material surface.
                .DrawShadow = False
                .DrawPremiumBorder = True
                .DrawSeparator = False
            End With
        End Sub

        Friend Shared Sub ConfigureSelectionPanelToolbar(panelOptions As DRAVOLIOApplicationPanelShellOptions, hasToolbar As Boolean)
            If panelOptions Is Nothing Then Return

            panelOptions.Toolbar.Visible = hasToolbar
            panelOptions.Toolbar.Alignment = DRAVOLIOApplicationPanelShellAlignment.Start
            ' One constant feeds the first and third metrics so the two values cannot drift apart.
            Const selectionToolbarActionHeight As Single = 36.0F
            ' With no toolbar, the last metric drops to 0 while the other metrics are still set.
            panelOptions.Toolbar.ConfigureActionMetrics(selectionToolbarActionHeight, 126.0F, selectionToolbarActionHeight, 8.0F, If(hasToolbar, 16.0F, 0.0F))
        End Sub

        Friend Shared Sub ConfigureSelectionPanelFooter(panelOptions As DRAVOLIOApplicationPanelShellOptions)
            If panelOptions Is Nothing Then Return

            panelOptions.Footer.Visible = True
            panelOptions.Footer.Alignment = DRAVOLIOApplicationPanelShellAlignment.Start
            Const selectionFooterActionHeight As Single = 38.0F
            panelOptions.Footer.ConfigureActionMetrics(selectionFooterActionHeight, 118.0F, selectionFooterActionHeight, 10.0F, 14.0F)
        End Sub

        Friend Shared Sub ApplySelectionPanelSizePreset(panelOptions As DRAVOLIOApplicationPanelShellOptions, preset As DRAVOLIOSelectionPanelSizePreset)
            If panelOptions Is Nothing Then Return

            ' Case Else covers every preset not listed here. That includes DialogLarge, which is
            ' the default SizePreset in the selection options.
            Select Case preset
                Case DRAVOLIOSelectionPanelSizePreset.Compact
                    panelOptions.ConfigureSurfaceSize(520.0F, 380.0F, 620.0F, 460.0F, 0.58F, 0.56F)
                Case DRAVOLIOSelectionPanelSizePreset.Wide
                    panelOptions.ConfigureSurfaceSize(820.0F, 520.0F, 940.0F, 620.0F, 0.82F, 0.72F)
                Case DRAVOLIOSelectionPanelSizePreset.Default
                    panelOptions.ConfigureSurfaceSize(620.0F, 460.0F, 700.0F, 520.0F, 0.64F, 0.64F)
                Case Else
                    panelOptions.ConfigureSurfaceSize(700.0F, 540.0F, 760.0F, 580.0F, 0.72F, 0.72F)
            End Select
        End Sub

        Friend Shared Function SelectionPanelDescriptionHeight(contentWidthPx As Single, hasDescription As Boolean) As Single
            If Not hasDescription Then
                Return 0.0F
            End If

            ' The cut-off is exclusive. Content 519.9px wide gets 44, and exactly 520px gets 28.
            Return If(contentWidthPx < 520.0F, 44.0F, 28.0F)
        End Function

        ''' <summary>
        ''' The fixed metrics below are kept as functions so every caller reads the same value from
        ''' one place.
        ''' </summary>
        Friend Shared Function SelectionPanelCountRowHeight() As Single
            Return 26.0F
        End Function

        Friend Shared Function SelectionPanelScrollTopGap() As Single
            Return 10.0F
        End Function

        Friend Shared Function SelectionPanelColumnGap() As Single
            Return 18.0F
        End Function

        Friend Shared Function SelectionPanelRowHeight() As Single
            Return 30.0F
        End Function

        Friend Shared Function SelectionPanelRowGap() As Single
            Return 6.0F
        End Function

        Friend Shared Function SelectionPanelEstimatedScrollRailWidth() As Single
            Return 22.0F
        End Function

        Friend Shared Function SelectionPanelContentLeftPad() As Single
            Return 2.0F
        End Function

        Friend Shared Function SelectionPanelMinimumColumnWidth() As Single
            Return 120.0F
        End Function

        Friend Shared Function SelectionPanelDescriptionBottomGap() As Single
            Return 4.0F
        End Function

        Friend Shared Function SelectionPanelGridThresholdItemCount() As Integer
            Return 8
        End Function

        Friend Shared Function SelectionPanelGridColumnCount() As Integer
            Return 4
        End Function
    End Class
End Namespace
