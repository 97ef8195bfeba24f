' Gathers the picker's presentation rules and a readiness check. The policy class offers stateless
' Shared helpers: hex text for colors, slot captions, the split of a preview area into two
' swatches, contrast text colors, and dpi-scaled radius, text size and inset values. It also has
' three capability flags fixed to True. The manifest snapshots seven flags at construction and
' derives one status in a fixed priority, and CreateDefault feeds it the policy flags and
' literals, which yields Ready.
Imports SkiaSharp
Imports ZenleNor.General

Namespace ZenleNor.Components
Friend NotInheritable Class DRAVOLIOColorPickerPremiumVisualPolicy

    Private Sub New()
    End Sub

    Friend Shared Function FormatHex(color As SKColor) As String
        ' Alpha is dropped, and each channel becomes two uppercase hex digits, so SKColor(255,
        ' 128, 0) gives #FF8000.
        Return "#" & color.Red.ToString("X2") & color.Green.ToString("X2") & color.Blue.ToString("X2")
    End Function

    Friend Shared Function FormatHexWithAlpha(color As SKColor) As String
        ' Opaque colors keep the six-digit form. Otherwise alpha comes first as #AARRGGBB, e.g.
        ' red at alpha 128 gives #80FF0000.
        If color.Alpha = 255 Then Return FormatHex(color)
        Return "#" & color.Alpha.ToString("X2") & color.Red.ToString("X2") & color.Green.ToString("X2") & color.Blue.ToString("X2")
    End Function

    Friend Shared Function ResolveActiveSummaryTitle(slot As DRAVOLIOColorPickerSlot) As String
        Return "Editing " & ResolveSlotLabel(slot)
    End Function

    Friend Shared Function ResolveSlotLabel(slot As DRAVOLIOColorPickerSlot) As String
        ' Any value other than Secondary is labelled Primary.
        Return If(slot = DRAVOLIOColorPickerSlot.Secondary, "Secondary", "Primary")
    End Function

    Friend Shared Function ResolvePreviewRects(previewRect As SKRect, dpi As Single) As DRAVOLIOColorPickerPremiumPreviewRects
        Dim safe As Single = PixelSnap.SafeDpi(dpi)
        ' Too small to draw: both rects are empty and IsValid is False.
        If previewRect.Width <= 2F OrElse previewRect.Height <= 2F Then
            Return New DRAVOLIOColorPickerPremiumPreviewRects() With {.PrimaryRect = SKRect.Empty, .SecondaryRect = SKRect.Empty, .GapPx = 0F, .IsValid = False}
        End If

        Dim gap As Single = Math.Max(4F, 7F * safe)
        Dim available As Single = previewRect.Width - gap
        ' Too narrow to split: the whole area goes to the primary swatch with no gap, and the
        ' result is still valid.
        If available < 18F Then
            Return New DRAVOLIOColorPickerPremiumPreviewRects() With {.PrimaryRect = previewRect, .SecondaryRect = SKRect.Empty, .GapPx = 0F, .IsValid = True}
        End If

        ' Width 100 at dpi 1 gives gap 7 and available 93, so each swatch is 46.5 wide and the
        ' secondary starts 53.5 from the left edge.
        Dim half As Single = available * 0.5F
        Dim primaryRect As New SKRect(previewRect.Left, previewRect.Top, previewRect.Left + half, previewRect.Bottom)
        Dim secondaryRect As New SKRect(primaryRect.Right + gap, previewRect.Top, previewRect.Right, previewRect.Bottom)
        Return New DRAVOLIOColorPickerPremiumPreviewRects() With {.PrimaryRect = PixelSnap.SnapRectHalf(primaryRect), .SecondaryRect = PixelSnap.SnapRectHalf(secondaryRect), .GapPx = gap, .IsValid = True}
    End Function

    Friend Shared Function ResolvePreviewTextColor(color As SKColor) As SKColor
        ' Rec. 601 luma weights give brightness in 0..1. At 0.62 and above the text is dark, below
        ' it white, both at alpha 238. Pure yellow scores 0.886 and gets dark text, while pure red
        ' scores 0.299 and gets white.
        Dim luminance As Single = (color.Red * 0.299F + color.Green * 0.587F + color.Blue * 0.114F) / 255F
        If luminance >= 0.62F Then
            Return New SKColor(23, 40, 57, 238)
        End If
        Return New SKColor(255, 255, 255, 238)
    End Function

    Friend Shared Function ResolveMutedPreviewTextColor(color As SKColor) As SKColor
        ' Same contrast choice as ResolvePreviewTextColor, at alpha 190.
        Return ResolvePreviewTextColor(color).WithAlpha(190)
    End Function

    Friend Shared Function ResolvePreviewRadius(previewRect As SKRect, dpi As Single) As Single
        Dim safe As Single = PixelSnap.SafeDpi(dpi)
        Dim proportional As Single = previewRect.Height * Values.ColorPickerTokens.PreviewPanelRadiusHeightRatio
        ' The height-proportional radius is bounded by dpi-scaled token limits. Math.Max is
        ' applied last, so the minimum wins if the bounds cross.
        Return Math.Max(Values.ColorPickerTokens.PreviewPanelRadiusMin * safe, Math.Min(Values.ColorPickerTokens.PreviewPanelRadiusMax * safe, proportional))
    End Function

    Friend Shared Function ResolveTextSize(rect As SKRect, dpi As Single, headline As Boolean) As Single
        Dim safe As Single = PixelSnap.SafeDpi(dpi)
        If headline Then
            ' Below 34 dpi-scaled px of height the compact token is used. headline picks the label
            ' tokens, otherwise the hex tokens.
            Return If(rect.Height < 34F * safe, Values.ColorPickerTokens.PreviewLabelCompactTextSize * safe, Values.ColorPickerTokens.PreviewLabelTextSize * safe)
        End If
        Return If(rect.Height < 34F * safe, Values.ColorPickerTokens.PreviewHexCompactTextSize * safe, Values.ColorPickerTokens.PreviewHexTextSize * safe)
    End Function

    Friend Shared Function ResolveSlotRightInset(dpi As Single) As Single
        Dim safe As Single = PixelSnap.SafeDpi(dpi)
        ' Never below 8 px, since 9 * dpi only takes over above dpi 8/9.
        Return Math.Max(8F, 9F * safe)
    End Function

    ''' <summary>
    ''' These three constants feed CreateDefault.
    ''' </summary>
    Friend Shared Function HasCircularWheelComposition() As Boolean
        Return True
    End Function

    Friend Shared Function HasDedicatedPreviewComposition() As Boolean
        Return True
    End Function

    Friend Shared Function HasRoleArcIdentity() As Boolean
        Return True
    End Function

End Class

''' <summary>
''' An immutable set of readiness flags whose Status reports the first unmet condition.
''' </summary>
Friend NotInheritable Class DRAVOLIOColorPickerPremiumReadinessManifest
    Private ReadOnly _HasCircularWheelComposition As Boolean
    Private ReadOnly _HasDedicatedPreviewComposition As Boolean
    Private ReadOnly _HasRoleArcIdentity As Boolean
    Private ReadOnly _HasApplyPreviewConnector As Boolean
    Private ReadOnly _HasPointerHoverPressedEvidence As Boolean
    Private ReadOnly _ParallelColorRouteAbsent As Boolean
    Private ReadOnly _PublicApiExpanded As Boolean

    Friend Sub New(hasCircularWheelComposition As Boolean, hasDedicatedPreviewComposition As Boolean, hasRoleArcIdentity As Boolean, hasApplyPreviewConnector As Boolean, hasPointerHoverPressedEvidence As Boolean, parallelColorRouteAbsent As Boolean, publicApiExpanded As Boolean)
        _HasCircularWheelComposition = hasCircularWheelComposition
        _HasDedicatedPreviewComposition = hasDedicatedPreviewComposition
        _HasRoleArcIdentity = hasRoleArcIdentity
        _HasApplyPreviewConnector = hasApplyPreviewConnector
        _HasPointerHoverPressedEvidence = hasPointerHoverPressedEvidence
        _ParallelColorRouteAbsent = parallelColorRouteAbsent
        _PublicApiExpanded = publicApiExpanded

    End Sub

    Friend ReadOnly Property HasCircularWheelComposition As Boolean
        Get
            Return _HasCircularWheelComposition
        End Get
    End Property

    Friend ReadOnly Property HasDedicatedPreviewComposition As Boolean
        Get
            Return _HasDedicatedPreviewComposition
        End Get
    End Property

    Friend ReadOnly Property HasRoleArcIdentity As Boolean
        Get
            Return _HasRoleArcIdentity
        End Get
    End Property

    Friend ReadOnly Property HasApplyPreviewConnector As Boolean
        Get
            Return _HasApplyPreviewConnector
        End Get
    End Property

    Friend ReadOnly Property HasPointerHoverPressedEvidence As Boolean
        Get
            Return _HasPointerHoverPressedEvidence
        End Get
    End Property

    Friend ReadOnly Property ParallelColorRouteAbsent As Boolean
        Get
            Return _ParallelColorRouteAbsent
        End Get
    End Property

    Friend ReadOnly Property PublicApiExpanded As Boolean
        Get
            Return _PublicApiExpanded
        End Get
    End Property

    Friend ReadOnly Property Status As DRAVOLIOColorPickerPremiumReadinessStatus
        Get
            ' The checks run in priority order and the first failure wins. An expanded public API
            ' or a present parallel route reports BlockedByParallelColorRoute whatever the other
            ' flags are. A missing dedicated preview also reports MissingCircularWheelComposition.
            If PublicApiExpanded OrElse Not ParallelColorRouteAbsent Then
                Return DRAVOLIOColorPickerPremiumReadinessStatus.BlockedByParallelColorRoute
            End If

            If Not HasCircularWheelComposition OrElse Not HasDedicatedPreviewComposition Then
                Return DRAVOLIOColorPickerPremiumReadinessStatus.MissingCircularWheelComposition
            End If

            If Not HasRoleArcIdentity Then
                Return DRAVOLIOColorPickerPremiumReadinessStatus.MissingRoleArcIdentity
            End If

            If Not HasApplyPreviewConnector Then
                Return DRAVOLIOColorPickerPremiumReadinessStatus.MissingApplyPreviewConnector
            End If

            If Not HasPointerHoverPressedEvidence Then
                Return DRAVOLIOColorPickerPremiumReadinessStatus.MissingPointerHoverPressedEvidence
            End If

            Return DRAVOLIOColorPickerPremiumReadinessStatus.Ready
        End Get
    End Property

    ''' <summary>
    ''' With the policy's constant True flags and these literals, every check in Status passes, so
    ''' the default manifest is Ready.
    ''' </summary>
    Friend Shared Function CreateDefault() As DRAVOLIOColorPickerPremiumReadinessManifest
        Return New DRAVOLIOColorPickerPremiumReadinessManifest(
            DRAVOLIOColorPickerPremiumVisualPolicy.HasCircularWheelComposition(),
            DRAVOLIOColorPickerPremiumVisualPolicy.HasDedicatedPreviewComposition(),
            DRAVOLIOColorPickerPremiumVisualPolicy.HasRoleArcIdentity(),
            hasApplyPreviewConnector:=True,
            hasPointerHoverPressedEvidence:=True,
            parallelColorRouteAbsent:=True,
            publicApiExpanded:=False)
    End Function
End Class

End Namespace
